-- Lists the batches of an item in stock in a warehouse (FEFO) with their master data (user fields
-- included), on hand, committed and still open after the picks on the document (p_rows).
-- Called by the batch picker B3S031.
create function b3_btchbin_getavailablebatchdtl(p_itemcode text, p_itemver text, p_loccode text, p_basetype text,
                                                p_baseentry int, p_baseline int, p_fatherobjtype text, p_rows text)
returns setof b3_btchbin_batch
language sql stable as $$
  with p as (
    select x.itemcode, x.distnumber, x.loccode, coalesce(nullif(x.selectqty, '')::numeric, 0) as selectqty
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_rows, '') || '</R>')
           columns itemcode text path 'ItemCode', distnumber text path 'DistNumber', loccode text path 'LocCode',
                   selectqty text path 'SelectQty') x
  ),
  a as (
    select b, q.quantity as onhand, q.commitqty as allocqty,
           q.quantity - coalesce((select sum(p.selectqty) from p
                                  where p.itemcode = b.itemcode and p.distnumber = b.distnumber
                                    and p.loccode = q.whscode), 0) as openqty
    from obtq q
    join obtn b on b.itemcode = q.itemcode and b.sysnumber = q.sysnumber
    where q.itemcode = p_itemcode and q.whscode = p_loccode and q.quantity > 0
  )
  select jsonb_populate_record(null::b3_btchbin_batch,
           to_jsonb(a.b) || jsonb_build_object(
             'lineid', row_number() over (order by (a.b).expdate nulls last, (a.b).indate nulls last, (a.b).absentry),
             'itemver', p_itemver, 'loccode', p_loccode, 'basetype', p_basetype, 'baseentry', p_baseentry,
             'baseline', p_baseline, 'objtype', 'Batch', 'onhand', a.onhand, 'allocqty', a.allocqty,
             'openqty', a.openqty, 'selectqty', 0, 'selectqty2', 0,
             'uom2rate', (select i."U_Uom2Rate" from oitm i where i.itemcode = p_itemcode)))
  from a
  where a.openqty > 0
  order by (a.b).expdate nulls last, (a.b).indate nulls last, (a.b).absentry
$$;
