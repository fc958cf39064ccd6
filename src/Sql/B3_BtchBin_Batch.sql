-- The row shape of a batch as the batch forms handle it: the batch master data of OBTN, user
-- fields included (inherited, so a user field added to OBTN shows here too), with the document
-- line, stock and pick quantities around it. It holds no rows: the batch procedures return it and
-- the forms declare their batch DataTables with it.
create table b3_btchbin_batch (
  lineid int, itemline int, itemver text, loccode text, basetype text, baseentry int, baseline int,
  objtype text, quantity numeric, quantity2 numeric, selectqty numeric, selectqty2 numeric,
  binalloc numeric, onhand numeric, openqty numeric, allocqty numeric, uom2rate numeric
) inherits (obtn);
