-- Proposes new batch numbers (YYYYMMDD-nnn, first numbers not yet used by the item) for one
-- receiving line, splitting its quantity over them. Called by batch creation B3S032 (AutoCreate).
create function b3_btchbin_getnewbatchs(p_itemcode text, p_itemver text, p_loccode text, p_docquan numeric,
                                        p_batchcount int, p_basetype text, p_baseentry int, p_baseline int,
                                        p_fatherobjtype text, p_reserved1 int, p_reserved2 int)
returns setof b3_btchbin_batch
language sql stable as $$
  with n as (
    select greatest(1, least(p_batchcount, floor(p_docquan)))::int as n
    where p_docquan > 0
  ),
  k as (
    select row_number() over (order by c.k)::int as lineid, c.distnumber, n.n
    from n
    cross join lateral (
      select s.k, to_char(current_date, 'YYYYMMDD') || '-' || lpad(s.k::text, greatest(3, length(s.k::text)), '0') as distnumber
      from generate_series(1, n.n + (select count(*)::int from obtn b where b.itemcode = p_itemcode)) s(k)
    ) c
    where not exists (select 1 from obtn b where b.itemcode = p_itemcode and b.distnumber = c.distnumber)
    order by c.k
    limit (select n from n)
  )
  select jsonb_populate_record(null::b3_btchbin_batch, jsonb_build_object(
           'lineid', k.lineid, 'itemcode', p_itemcode, 'distnumber', k.distnumber,
           'quantity', case when k.lineid = k.n then p_docquan - floor(p_docquan / k.n) * (k.n - 1)
                            else floor(p_docquan / k.n) end,
           'itemver', p_itemver, 'loccode', p_loccode, 'basetype', p_basetype, 'baseentry', p_baseentry,
           'baseline', p_baseline, 'objtype', 'Batch', 'status', '0', 'binalloc', 0))
  from k
  order by k.lineid
$$;
