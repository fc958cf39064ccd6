-- The line list of the batch picker: one row per document line with its quantity, what is already
-- picked, what is still open and whether its warehouse uses bins. Called by the batch picker B3S031.
create function b3_btchbin_getbatchitemdetailforselect(p_rows text)
returns table(itemline int, itemcode text, itemver text, loccode text, docquan numeric, openqty numeric,
              totalcreat numeric, totalobj int, binactivat text, basetype text, baseentry int, baseline int)
language sql stable as $$
  select r.itemline, r.itemcode, r.itemver, r.loccode, r.docquan, r.docquan - r.totalcreat, r.totalcreat,
         r.totalobj, coalesce(w.binactivat, 'N'), r.basetype, r.baseentry, r.baseline
  from (
    select x.ord, nullif(x.lineid, '')::int as itemline, x.itemcode, coalesce(x.itemver, '') as itemver,
           coalesce(x.loccode, '') as loccode, coalesce(nullif(x.quantity, '')::numeric, 0) as docquan,
           coalesce(nullif(x.selectqty, '')::numeric, 0) as totalcreat,
           coalesce(nullif(x.totalobj, '')::int, 0) as totalobj, coalesce(x.basetype, '') as basetype,
           coalesce(nullif(x.baseentry, '')::int, 0) as baseentry, coalesce(nullif(x.baseline, '')::int, 0) as baseline
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_rows, '') || '</R>')
           columns ord for ordinality, lineid text path 'LineId', itemcode text path 'ItemCode',
                   itemver text path 'ItemVer', loccode text path 'LocCode', quantity text path 'Quantity',
                   selectqty text path 'SelectQty', totalobj text path 'TotalObj', basetype text path 'BaseType',
                   baseentry text path 'BaseEntry', baseline text path 'BaseLine') x
  ) r
  left join owhs w on w.whscode = r.loccode
  order by r.ord
$$;
