-- Lists the bins of a warehouse that still hold the item (per batch and bin for batches, FEFO then
-- bin code; per bin otherwise), less what is already picked elsewhere (p_rows).
-- Called by the bin picker B3S033 and the batch picker B3S031.
create function b3_btchbin_getavailablebindtl(p_itemcode text, p_itemver text, p_loccode text, p_objtype text,
                                              p_distnumber text, p_basetype text, p_baseentry int, p_baseline int,
                                              p_rows text)
returns table(lineid int, distnumber text, binentry int, bincode text, onhand numeric, openqty numeric,
              allocqty numeric, selectqty numeric)
language sql stable as $$
  with p as (
    select x.distnumber, nullif(x.binentry, '')::int as binentry,
           coalesce(nullif(x.selectqty, '')::numeric, 0) as selectqty
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_rows, '') || '</R>')
           columns distnumber text path 'DistNumber', binentry text path 'BinEntry', selectqty text path 'SelectQty') x
  ),
  s as (
    select b.distnumber, o.absentry as binentry, o.bincode, q.onhandqty as onhand,
           b.expdate, b.indate, b.absentry as batchabs
    from obbq q
    join obtn b on b.absentry = q.snbmdabs
    join obin o on o.absentry = q.binabs
    where p_objtype = 'Batch' and q.itemcode = p_itemcode and q.whscode = p_loccode and q.onhandqty > 0
      and (coalesce(p_distnumber, '') = '' or b.distnumber = p_distnumber)
    union all
    select '', o.absentry, o.bincode, q.onhandqty, null, null, null
    from oibq q
    join obin o on o.absentry = q.binabs
    where p_objtype is distinct from 'Batch' and q.itemcode = p_itemcode and q.whscode = p_loccode
  ),
  a as (
    select s.*, s.onhand - coalesce((select sum(p.selectqty) from p
                                     where p.binentry = s.binentry
                                       and (p.distnumber is null or p.distnumber = s.distnumber)), 0) as openqty
    from s
  )
  select row_number() over (order by a.expdate nulls last, a.indate nulls last, a.batchabs, a.bincode)::int,
         a.distnumber, a.binentry, a.bincode, a.onhand, a.openqty, 0::numeric, 0::numeric
  from a
  where a.openqty > 0
  order by 1
$$;
