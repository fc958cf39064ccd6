-- Lists, for each item/version/warehouse of the given document lines, the batches in stock there
-- with their free quantity (on hand less committed), first to use first (FEFO).
-- Called by B3S030 for the automatic batch allocation.
create function b3_btchbin_getbatchqty(p_rows text)
returns table(itemcode text, itemver text, loccode text, distnumber text, quantity numeric)
language sql stable as $$
  with k as (
    select x.itemcode, coalesce(x.itemver, '') as itemver, coalesce(x.loccode, '') as loccode, min(x.ord) as ord
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_rows, '') || '</R>')
           columns ord for ordinality, itemcode text path 'ItemCode', itemver text path 'ItemVer',
                   loccode text path 'LocCode') x
    group by 1, 2, 3
  )
  select k.itemcode, k.itemver, k.loccode, b.distnumber, q.quantity - q.commitqty
  from k
  join oitm i on i.itemcode = k.itemcode and i.manbtchnum = 'Y'
  join obtq q on q.itemcode = k.itemcode and q.whscode = k.loccode
  join obtn b on b.itemcode = q.itemcode and b.sysnumber = q.sysnumber
  where q.quantity - q.commitqty > 0
  order by k.ord, b.expdate nulls last, b.indate nulls last, b.absentry
$$;
