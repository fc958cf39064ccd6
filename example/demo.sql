-- Demo data for the example and the tests (action: sql demo.sql): the example document's tables,
-- and a company with branches, items with and without batches, a warehouse with bins and one
-- without, batches with stock in the warehouse and in its bins. Safe to load again.
create table if not exists "@B3DOC" ("DocEntry" int, "U_BPLId" int, "U_DocDate" date);
create table if not exists "@B3DOC1" ("LineId" int, "U_ItemCode" text, "U_ItemVer" text, "U_WhsCode" text,
                                      "U_Quantity" numeric, "U_BinAlloc" numeric);
create table if not exists "@B3DOC2" ("LineId" int, "U_ItemLine" int, "U_ObjType" text, "U_DistNumber" text,
                                      "U_Quantity" numeric, "U_ItemCode" text, "U_ItemVer" text, "U_WhsCode" text,
                                      "U_ExpDate" date, "U_InDate" date, "U_M1_Color" text);
create table if not exists "@B3DOC3" ("LineId" int, "U_ItemLine" int, "U_ObjType" text, "U_BinEntry" int, "U_BinCode" text,
                                      "U_Quantity" numeric, "U_DistNumber" text, "U_ItemCode" text, "U_ItemVer" text,
                                      "U_WhsCode" text);
alter table obtn add column if not exists "U_M1_Color" text;

truncate ousr, ohem, oadm, obpl, oitm, owhs, obin, obtn, obtq, obbq, oibq, cufd, "@A0000";
insert into oadm values ('1', 'Y');
insert into obpl values (1, '总部', 'N'), (2, '上海店', 'N'), (3, '北京店', 'Y');
insert into ousr values (1, 'manager'), (2, 'clerk');
insert into ohem values (10, 1);
insert into oitm (itemcode, itemname, manbtchnum, "U_Uom2Rate") values
  ('A001', '批次物料', 'Y', 2), ('B001', '普通物料', 'N', 0), ('C001', '批次物料二', 'Y', 0);
insert into owhs values ('W01', '库位仓', 'Y', 103), ('W02', '普通仓', 'N', null);
insert into obin values (101, 'W01-A-01', 'W01'), (102, 'W01-A-02', 'W01'), (103, 'W01-B-01', 'W01');
insert into obtn (absentry, itemcode, sysnumber, distnumber, expdate, indate, "U_M1_Color") values
  (1, 'A001', 1, 'A-01', '2027-06-30', '2026-03-01', '红'),
  (2, 'A001', 2, 'A-02', '2027-03-31', '2026-01-10', '蓝'),
  (3, 'A001', 3, 'A-03', null, '2026-05-01', '绿'),
  (4, 'C001', 1, 'C-01', null, '2026-02-01', null);
insert into obtq values ('A001', 1, 'W01', 8, 0), ('A001', 2, 'W01', 6, 2), ('A001', 3, 'W01', 5, 0),
  ('A001', 1, 'W02', 4, 0), ('C001', 1, 'W02', 9, 0);
insert into obbq values ('A001', 1, 101, 'W01', 5), ('A001', 1, 102, 'W01', 3), ('A001', 2, 102, 'W01', 6),
  ('A001', 3, 103, 'W01', 5);
insert into oibq values ('B001', 101, 'W01', 6), ('B001', 103, 'W01', 20);
insert into cufd values ('OBTN', 0, 'M1_Color', '颜色'), ('OBTN', 1, 'M0_ItemVer', '版本'), ('OBTN', 2, 'B3_Flag', '标志');
insert into "@A0000" values ('M1', '模块一'), ('M0', '版本模块'), ('B3', '本模块');
