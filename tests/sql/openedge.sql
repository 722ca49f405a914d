-- OpenEdge stand-in: a PUB schema and the SYSPROGRESS catalog tables that describe it.
DROP SCHEMA IF EXISTS "PUB" CASCADE;
DROP SCHEMA IF EXISTS "SYSPROGRESS" CASCADE;
CREATE SCHEMA "PUB";
CREATE TABLE "PUB"."Customer" ("CustNum" integer PRIMARY KEY, "Name" varchar(30));
CREATE TABLE "PUB"."Order" ("OrderNum" integer PRIMARY KEY, "CustNum" integer, "OrderDate" date);
CREATE VIEW "PUB"."CustOrders" AS SELECT c."Name", o."OrderNum" FROM "PUB"."Customer" c JOIN "PUB"."Order" o USING ("CustNum");
INSERT INTO "PUB"."Customer" VALUES (1, 'Lift Tours'), (2, 'Urpon Frisbee');
INSERT INTO "PUB"."Order" VALUES (100, 1, '2026-03-01'), (101, 2, '2026-03-02');
CREATE SCHEMA "SYSPROGRESS";
CREATE TABLE "SYSPROGRESS"."SYSTABLES" ("OWNER" varchar(32), "TBL" varchar(32), "TBLTYPE" varchar(1));
INSERT INTO "SYSPROGRESS"."SYSTABLES" VALUES
    ('PUB', 'Customer', 'T'), ('PUB', 'Order', 'T'), ('PUB', 'CustOrders', 'V'),
    ('PUB', 'NextOrderNum', 'S'), ('SYSPROGRESS', 'SYSTABLES', 'T');
CREATE TABLE "SYSPROGRESS"."SYS_REF_CONSTRS" ("OWNER" varchar(32), "TBLNAME" varchar(32), "CNSTRNAME" varchar(32),
    "REFOWNER" varchar(32), "REFTBLNAME" varchar(32), "REFCNSTRNAME" varchar(32));
INSERT INTO "SYSPROGRESS"."SYS_REF_CONSTRS" VALUES ('PUB', 'Order', 'OrderCustomer', 'PUB', 'Customer', 'CustomerKey');
CREATE TABLE "SYSPROGRESS"."SYS_KEYCOL_USAGE" ("OWNER" varchar(32), "TBLNAME" varchar(32), "CNSTRNAME" varchar(32),
    "COLNAME" varchar(32), "COLPOSITION" integer);
INSERT INTO "SYSPROGRESS"."SYS_KEYCOL_USAGE" VALUES
    ('PUB', 'Order', 'OrderCustomer', 'CustNum', 1), ('PUB', 'Customer', 'CustomerKey', 'CustNum', 1);
