-- 1010data stand-in: a sys_tables list and a table of the types that the 1010data provider maps.
DROP TABLE IF EXISTS shipment;
DROP TABLE IF EXISTS sys_tables;
CREATE TABLE shipment (id int PRIMARY KEY, status enum('open', 'sent'), fragile bit(1), note varchar(20));
CREATE TABLE sys_tables (TABLE_NAME varchar(64), TABLE_TYPE varchar(16));
INSERT INTO sys_tables VALUES ('shipment', 'TABLE'), ('customer_orders', 'VIEW');
