-- Proposes the bin of warehouse p_loccode that receives p_qty of the item (of batch p_distnumber
-- when given): the bin already holding most of it, else the warehouse's default bin, else its
-- first bin. Called by bin assignment B3S034, batch creation B3S032 and the batch picker B3S031.
create function b3_btchbin_allocbin(p_itemcode text, p_itemver text, p_loccode text, p_distnumber text,
                                    p_qty numeric, p_basetype text, p_baseentry int, p_baseline int)
returns table(binentry int, bincode text, quantity numeric)
language sql stable as $$
  select c.binentry, c.bincode, p_qty
  from (
    select 1 as rank, o.absentry as binentry, o.bincode, q.onhandqty as held
    from obbq q
    join obtn b on b.absentry = q.snbmdabs
    join obin o on o.absentry = q.binabs and o.whscode = p_loccode
    where coalesce(p_distnumber, '') <> '' and q.itemcode = p_itemcode and b.distnumber = p_distnumber
      and q.whscode = p_loccode and q.onhandqty > 0
    union all
    select 1, o.absentry, o.bincode, q.onhandqty
    from oibq q
    join obin o on o.absentry = q.binabs and o.whscode = p_loccode
    where coalesce(p_distnumber, '') = '' and q.itemcode = p_itemcode and q.whscode = p_loccode and q.onhandqty > 0
    union all
    select 2, o.absentry, o.bincode, 0
    from owhs w
    join obin o on o.absentry = w.dftbinabs and o.whscode = w.whscode
    where w.whscode = p_loccode
    union all
    select 3, o.absentry, o.bincode, 0
    from obin o
    where o.whscode = p_loccode
  ) c
  where p_qty > 0
    and exists (select 1 from owhs w where w.whscode = p_loccode and w.binactivat = 'Y')
  order by c.rank, c.held desc, c.bincode
  limit 1
$$;
