-- Save check of a document's batch and bin picks: returns one row, the first line (by LineId)
-- whose batches (error 1) or bins (error 2: item without batches, 3: per batch) do not cover
-- its quantity, or (0, '', 0). Called by B3S030, which opens the batch or bin picker on error.
create function b3_btchbin_checkselectedbtchbinqty(p_lines text, p_batches text, p_bins text)
returns table(error int, error_message text, lineid int)
language sql stable as $$
  with l as (
    select nullif(x.lineid, '')::int as lineid, x.itemcode, coalesce(x.loccode, '') as loccode,
           coalesce(nullif(x.quantity, '')::numeric, 0) as quantity,
           coalesce(i.manbtchnum, 'N') = 'Y' as isbatch, coalesce(w.binactivat, 'N') = 'Y' as isbin
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_lines, '') || '</R>')
           columns lineid text path 'LineId', itemcode text path 'ItemCode', loccode text path 'LocCode',
                   quantity text path 'Quantity') x
    left join oitm i on i.itemcode = x.itemcode
    left join owhs w on w.whscode = x.loccode
  ),
  bt as (
    select nullif(x.itemline, '')::int as itemline, coalesce(x.distnumber, '') as distnumber,
           sum(coalesce(nullif(x.quantity, '')::numeric, 0)) as quantity
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_batches, '') || '</R>')
           columns itemline text path 'ItemLine', distnumber text path 'DistNumber', quantity text path 'Quantity') x
    group by 1, 2
  ),
  bn as (
    select nullif(x.itemline, '')::int as itemline, coalesce(x.distnumber, '') as distnumber,
           sum(coalesce(nullif(x.quantity, '')::numeric, 0)) as quantity
    from xmltable('/R/Row' passing xmlparse(document '<R>' || coalesce(p_bins, '') || '</R>')
           columns itemline text path 'ItemLine', distnumber text path 'DistNumber', quantity text path 'Quantity') x
    group by 1, 2
  ),
  e as (
    select l.lineid, 1 as error, '' as distnumber,
           format('行%s 物料%s：已选批次数量%s小于行数量%s', l.lineid, l.itemcode, trim_scale(s.qty), trim_scale(l.quantity)) as msg
    from l
    cross join lateral (select coalesce(sum(bt.quantity), 0) as qty from bt where bt.itemline = l.lineid) s
    where l.isbatch and s.qty < l.quantity
    union all
    select l.lineid, 2, '',
           format('行%s 物料%s：已分配库位数量%s小于行数量%s', l.lineid, l.itemcode, trim_scale(s.qty), trim_scale(l.quantity))
    from l
    cross join lateral (select coalesce(sum(bn.quantity), 0) as qty from bn where bn.itemline = l.lineid) s
    where not l.isbatch and l.isbin and s.qty < l.quantity
    union all
    select l.lineid, 3, bt.distnumber,
           format('行%s 物料%s 批次%s：已分配库位数量%s小于批次数量%s', l.lineid, l.itemcode, bt.distnumber,
                  trim_scale(coalesce(bn.quantity, 0)), trim_scale(bt.quantity))
    from l
    join bt on bt.itemline = l.lineid
    left join bn on bn.itemline = l.lineid and bn.distnumber = bt.distnumber
    where l.isbatch and l.isbin and coalesce(bn.quantity, 0) < bt.quantity
  )
  select r.error, r.msg, r.lineid
  from (
    select e.error, e.msg, e.lineid, e.distnumber from e
    union all
    select 0, '', 0, ''
  ) r
  order by r.error = 0, r.lineid, r.error, r.distnumber
  limit 1
$$;
