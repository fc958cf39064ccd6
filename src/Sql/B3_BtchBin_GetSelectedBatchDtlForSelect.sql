-- Loads the batches already picked on a document: one row per line and batch with the picked
-- quantities summed, the batch master data (user fields included) and its stock in the line's
-- warehouse. Called by the batch picker B3S031.
create function b3_btchbin_getselectedbatchdtlforselect(p_rows text)
returns setof b3_btchbin_batch
language sql stable as $$
  with r as (
    select x.ord, x.itemcode, coalesce(x.itemver, '') as itemver, coalesce(x.loccode, '') as loccode,
           nullif(x.itemline, '')::int as itemline, coalesce(x.distnumber, '') as distnumber,
           coalesce(nullif(x.selectqty, '')::numeric, 0) as selectqty,
           coalesce(nullif(x.selectqty2, '')::numeric, 0) as selectqty2,
           coalesce(nullif(x.binalloc, '')::numeric, 0) as binalloc,
           coalesce(x.basetype, '') as basetype, coalesce(nullif(x.baseentry, '')::int, 0) as baseentry,
           coalesce(nullif(x.baseline, '')::int, 0) as baseline, coalesce(x.objtype, '') as objtype
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_rows, '') || '</R>')
           columns ord for ordinality, itemcode text path 'ItemCode', itemver text path 'ItemVer',
                   loccode text path 'LocCode', itemline text path 'ItemLine', distnumber text path 'DistNumber',
                   selectqty text path 'SelectQty', selectqty2 text path 'SelectQty2', binalloc text path 'BinAlloc',
                   basetype text path 'BaseType', baseentry text path 'BaseEntry', baseline text path 'BaseLine',
                   objtype text path 'ObjType') x
  ),
  g as (
    select distinct on (r.itemline, r.distnumber) r.*,
           sum(r.selectqty) over w as sumqty, sum(r.selectqty2) over w as sumqty2, sum(r.binalloc) over w as sumalloc
    from r
    window w as (partition by r.itemline, r.distnumber)
    order by r.itemline, r.distnumber, r.ord
  )
  select jsonb_populate_record(null::b3_btchbin_batch,
           coalesce(to_jsonb(b), '{}'::jsonb) || jsonb_build_object(
             'lineid', row_number() over (order by g.itemline, g.distnumber), 'itemline', g.itemline,
             'itemcode', g.itemcode, 'distnumber', g.distnumber, 'itemver', g.itemver, 'loccode', g.loccode,
             'basetype', g.basetype, 'baseentry', g.baseentry, 'baseline', g.baseline, 'objtype', g.objtype,
             'selectqty', g.sumqty, 'selectqty2', g.sumqty2, 'binalloc', g.sumalloc,
             'onhand', coalesce((select sum(q.quantity) from obtq q
                                 where q.itemcode = b.itemcode and q.sysnumber = b.sysnumber and q.whscode = g.loccode), 0)))
  from g
  left join obtn b on b.itemcode = g.itemcode and b.distnumber = g.distnumber
  order by g.itemline, g.distnumber
$$;
