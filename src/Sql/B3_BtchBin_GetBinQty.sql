-- Lists, for each item/version/warehouse of the given document lines, what each bin of that
-- warehouse holds: per batch and bin for batch items (FEFO, then bin code), per bin otherwise
-- (distnumber ''). Called by B3S030 for the automatic bin allocation.
create function b3_btchbin_getbinqty(p_rows text)
returns table(itemcode text, itemver text, loccode text, distnumber text, binentry int, bincode text, quantity numeric)
language sql stable as $$
  with k as (
    select x.itemcode, coalesce(x.itemver, '') as itemver, coalesce(x.loccode, '') as loccode, min(x.ord) as ord
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_rows, '') || '</R>')
           columns ord for ordinality, itemcode text path 'ItemCode', itemver text path 'ItemVer',
                   loccode text path 'LocCode') x
    group by 1, 2, 3
  )
  select r.itemcode, r.itemver, r.loccode, r.distnumber, r.binentry, r.bincode, r.quantity
  from (
    select k.ord, k.itemcode, k.itemver, k.loccode, b.distnumber, o.absentry as binentry, o.bincode,
           q.onhandqty as quantity, b.expdate, b.indate, b.absentry as batchabs
    from k
    join oitm i on i.itemcode = k.itemcode and i.manbtchnum = 'Y'
    join obbq q on q.itemcode = k.itemcode and q.whscode = k.loccode
    join obtn b on b.absentry = q.snbmdabs
    join obin o on o.absentry = q.binabs
    where q.onhandqty > 0
    union all
    select k.ord, k.itemcode, k.itemver, k.loccode, '', o.absentry, o.bincode, q.onhandqty, null, null, null
    from k
    join oitm i on i.itemcode = k.itemcode and i.manbtchnum <> 'Y'
    join oibq q on q.itemcode = k.itemcode and q.whscode = k.loccode
    join obin o on o.absentry = q.binabs
    where q.onhandqty > 0
  ) r
  order by r.ord, r.expdate nulls last, r.indate nulls last, r.batchabs, r.bincode
$$;
