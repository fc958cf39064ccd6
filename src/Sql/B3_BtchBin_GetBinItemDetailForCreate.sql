-- The line list of bin assignment: one row per document line (or per batch of a line when
-- p_isbatch = 'Y') with its quantity, what is already assigned (SelectQty) and what is still open.
-- Called by bin assignment B3S034; the contract is that of the bin picker's line list.
create function b3_btchbin_getbinitemdetailforcreate(p_rows text, p_isbatch text)
returns table(itemline int, distnumber text, itemcode text, itemver text, loccode text, basetype text,
              baseentry int, baseline int, docquan numeric, openqty numeric, totalcreat numeric, totalobj int)
language sql stable as $$
  select * from b3_btchbin_getbinitemdetailforselect(p_rows, p_isbatch)
$$;
