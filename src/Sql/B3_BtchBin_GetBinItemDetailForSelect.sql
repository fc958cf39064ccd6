-- The line list of the bin picker: one row per document line (or per batch of a line when
-- p_isbatch = 'Y') with its quantity, what is already picked and what is still open.
-- Called by the bin picker B3S033.
create function b3_btchbin_getbinitemdetailforselect(p_rows text, p_isbatch text)
returns table(itemline int, distnumber text, itemcode text, itemver text, loccode text, basetype text,
              baseentry int, baseline int, docquan numeric, openqty numeric, totalcreat numeric, totalobj int)
language sql stable as $$
  select r.itemline, r.distnumber, r.itemcode, r.itemver, r.loccode, r.basetype, r.baseentry, r.baseline,
         r.docquan, r.docquan - r.totalcreat, r.totalcreat, r.totalobj
  from (
    select x.ord, nullif(x.lineid, '')::int as itemline,
           case when p_isbatch = 'Y' then coalesce(x.distnumber, '') else '' end as distnumber,
           x.itemcode, coalesce(x.itemver, '') as itemver, coalesce(x.loccode, '') as loccode,
           coalesce(x.basetype, '') as basetype, coalesce(nullif(x.baseentry, '')::int, 0) as baseentry,
           coalesce(nullif(x.baseline, '')::int, 0) as baseline,
           coalesce(nullif(x.quantity, '')::numeric, 0) as docquan,
           coalesce(nullif(x.selectqty, '')::numeric, 0) as totalcreat,
           coalesce(nullif(x.totalobj, '')::int, 0) as totalobj
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_rows, '') || '</R>')
           columns ord for ordinality, lineid text path 'LineId', itemcode text path 'ItemCode',
                   itemver text path 'ItemVer', loccode text path 'LocCode', distnumber text path 'DistNumber',
                   quantity text path 'Quantity', selectqty text path 'SelectQty', totalobj text path 'TotalObj',
                   basetype text path 'BaseType', baseentry text path 'BaseEntry', baseline text path 'BaseLine') x
  ) r
  order by r.ord
$$;
