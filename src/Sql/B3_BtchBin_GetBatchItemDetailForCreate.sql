-- The line list of batch creation: one row per receiving document line with its quantity, what is
-- already created, what is still open, the default number of new batches and the item and
-- warehouse settings the form needs. Called by batch creation B3S032.
create function b3_btchbin_getbatchitemdetailforcreate(p_rows text)
returns table(itemline int, itemcode text, itemver text, loccode text, docquan numeric, openqty numeric,
              totalcreat numeric, totalobj int, batchcount int, mansernum text, binactivat text, enableuom2 text,
              basetype text, baseentry int, baseline int)
language sql stable as $$
  select r.itemline, r.itemcode, r.itemver, r.loccode, r.docquan, r.docquan - r.totalcreat, r.totalcreat,
         r.totalobj,
         case when i.mansernum = 'Y' then greatest(ceil(r.docquan), 1)::int else 1 end,
         coalesce(i.mansernum, 'N'), coalesce(w.binactivat, 'N'),
         case when i."U_Uom2Rate" > 0 then 'Y' else 'N' end,
         r.basetype, r.baseentry, r.baseline
  from (
    select x.ord, nullif(x.lineid, '')::int as itemline, x.itemcode, coalesce(x.itemver, '') as itemver,
           coalesce(x.loccode, '') as loccode, coalesce(nullif(x.quantity, '')::numeric, 0) as docquan,
           coalesce(nullif(x.createdqty, '')::numeric, 0) as totalcreat,
           coalesce(nullif(x.totalobj, '')::int, 0) as totalobj, coalesce(x.basetype, '') as basetype,
           coalesce(nullif(x.baseentry, '')::int, 0) as baseentry, coalesce(nullif(x.baseline, '')::int, 0) as baseline
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_rows, '') || '</R>')
           columns ord for ordinality, lineid text path 'LineId', itemcode text path 'ItemCode',
                   itemver text path 'ItemVer', loccode text path 'LocCode', quantity text path 'Quantity',
                   createdqty text path 'CreatedQty', totalobj text path 'TotalObj', basetype text path 'BaseType',
                   baseentry text path 'BaseEntry', baseline text path 'BaseLine') x
  ) r
  left join oitm i on i.itemcode = r.itemcode
  left join owhs w on w.whscode = r.loccode
  order by r.ord
$$;
