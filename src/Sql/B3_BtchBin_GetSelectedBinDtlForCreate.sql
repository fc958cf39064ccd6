-- Loads the bin assignments already stored on a receiving document (rows with CreatedQty): one
-- row per line, batch and bin with the assigned quantity summed, as the picks' list gives them.
-- Called by bin assignment B3S034 and batch creation B3S032.
create function b3_btchbin_getselectedbindtlforcreate(p_rows text)
returns table(lineid int, itemline int, distnumber text, binentry int, bincode text, quantity numeric,
              objtype text, itemcode text, itemver text, loccode text, basetype text, baseentry int, baseline int)
language sql stable as $$
  select s.lineid, s.itemline, s.distnumber, s.binentry, s.bincode, s.selectqty, s.objtype, s.itemcode,
         s.itemver, s.loccode, s.basetype, s.baseentry, s.baseline
  from b3_btchbin_getselectedbindtlforselect(p_rows) s
$$;
