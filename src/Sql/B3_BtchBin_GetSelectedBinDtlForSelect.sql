-- Loads the bin picks already stored on a document: one row per line, batch and bin with the
-- picked quantity (SelectQty, or CreatedQty for bins of received goods) summed and what the bin
-- holds of the item (of that batch) now. Called by the bin picker B3S033 and the batch picker
-- B3S031, and through b3_btchbin_getselectedbindtlforcreate by B3S034 and B3S032.
create function b3_btchbin_getselectedbindtlforselect(p_rows text)
returns table(lineid int, itemline int, distnumber text, binentry int, bincode text, selectqty numeric,
              onhand numeric, objtype text, itemcode text, itemver text, loccode text, basetype text,
              baseentry int, baseline int)
language sql stable as $$
  with r as (
    select x.ord, x.itemcode, coalesce(x.itemver, '') as itemver, coalesce(x.loccode, '') as loccode,
           nullif(x.itemline, '')::int as itemline, coalesce(x.distnumber, '') as distnumber,
           nullif(x.binentry, '')::int as binentry, coalesce(nullif(coalesce(x.selectqty, x.createdqty), '')::numeric, 0) as selectqty,
           coalesce(x.basetype, '') as basetype, coalesce(nullif(x.baseentry, '')::int, 0) as baseentry,
           coalesce(nullif(x.baseline, '')::int, 0) as baseline, coalesce(x.objtype, '') as objtype
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_rows, '') || '</R>')
           columns ord for ordinality, itemcode text path 'ItemCode', itemver text path 'ItemVer',
                   loccode text path 'LocCode', itemline text path 'ItemLine', distnumber text path 'DistNumber',
                   binentry text path 'BinEntry', selectqty text path 'SelectQty', createdqty text path 'CreatedQty',
                   basetype text path 'BaseType', baseentry text path 'BaseEntry', baseline text path 'BaseLine',
                   objtype text path 'ObjType') x
  ),
  g as (
    select distinct on (r.itemline, r.distnumber, r.binentry) r.*,
           sum(r.selectqty) over (partition by r.itemline, r.distnumber, r.binentry) as total
    from r
    order by r.itemline, r.distnumber, r.binentry, r.ord
  )
  select row_number() over (order by g.itemline, g.distnumber, o.bincode, g.binentry)::int,
         g.itemline, g.distnumber, g.binentry, o.bincode, g.total,
         case when g.distnumber <> '' then
           coalesce((select sum(q.onhandqty) from obbq q join obtn b on b.absentry = q.snbmdabs
                     where q.itemcode = g.itemcode and q.binabs = g.binentry and b.distnumber = g.distnumber), 0)
         else
           coalesce((select sum(q.onhandqty) from oibq q where q.itemcode = g.itemcode and q.binabs = g.binentry), 0)
         end,
         g.objtype, g.itemcode, g.itemver, g.loccode, g.basetype, g.baseentry, g.baseline
  from g
  left join obin o on o.absentry = g.binentry
  order by 1
$$;
