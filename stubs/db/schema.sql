-- Stand-in for the host's company database: only the tables and columns that the add-on's own
-- SQL and its procedures (src/Sql) read. Identifiers are unquoted (PostgreSQL folds them to lower
-- case, as the add-on's T-SQL writes them); user fields keep their "U_" spelling.

-- T-SQL concatenates text with +; the add-on's CUFD query relies on it.
create function b3_text_plus(text, text) returns text language sql immutable as 'select $1 || $2';
create operator + (leftarg = text, rightarg = text, function = b3_text_plus);

create table ousr (userid int primary key, user_code text not null unique);
create table ohem (empid int primary key, userid int);
create table oadm (sriuniqfld text, mltpbrnchs text not null default 'N');
create table obpl (bplid int primary key, bplname text not null, disabled text not null default 'N');

create table oitm (itemcode text primary key, itemname text, manbtchnum text not null default 'N',
                   mansernum text not null default 'N', "U_Uom2Rate" numeric not null default 0);
create table owhs (whscode text primary key, whsname text, binactivat text not null default 'N', dftbinabs int);
create table obin (absentry int primary key, bincode text not null unique, whscode text not null);

-- batches, and their stock per warehouse (committed = held by other documents) and per bin
create table obtn (absentry int primary key, itemcode text not null, sysnumber int not null, distnumber text not null,
                   mnfserial text, lotnumber text, expdate date, mnfdate date, indate date,
                   status text not null default '0', location text, notes text, createdate date,
                   unique (itemcode, distnumber));
create table obtq (itemcode text not null, sysnumber int not null, whscode text not null,
                   quantity numeric not null default 0, commitqty numeric not null default 0);
create table obbq (itemcode text not null, snbmdabs int not null, binabs int not null, whscode text not null,
                   onhandqty numeric not null default 0);
-- stock per bin of items without batches
create table oibq (itemcode text not null, binabs int not null, whscode text not null, onhandqty numeric not null default 0);

-- user fields and the add-on modules whose fields the batch forms show
create table cufd (tableid text not null, fieldid int not null, aliasid text not null, descr text);
create table "@A0000" (code text primary key, name text);
