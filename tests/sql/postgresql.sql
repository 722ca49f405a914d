DROP VIEW IF EXISTS customer_orders;
DROP TABLE IF EXISTS orders;
DROP TABLE IF EXISTS customer;
CREATE TABLE customer (id integer PRIMARY KEY, name varchar(40) NOT NULL, joined date);
CREATE TABLE orders (id integer PRIMARY KEY, customer_id integer NOT NULL REFERENCES customer (id), amount numeric(10,2));
CREATE VIEW customer_orders AS SELECT c.name, o.amount FROM customer c JOIN orders o ON o.customer_id = c.id;
INSERT INTO customer VALUES (1, 'Ann', '2026-01-05'), (2, 'Bob', '2026-02-10');
INSERT INTO orders VALUES (10, 1, 12.50), (11, 1, 7.25), (12, 2, 100.00);
DROP SCHEMA IF EXISTS parts CASCADE;
CREATE SCHEMA parts;
CREATE TABLE parts.line (order_id integer, line_no integer, PRIMARY KEY (order_id, line_no));
CREATE TABLE parts.line_note (line_no integer, order_id integer, note text,
    CONSTRAINT line_ref FOREIGN KEY (order_id, line_no) REFERENCES parts.line (order_id, line_no));
CREATE TABLE parts.line_part (order_id integer, line_no integer, part text,
    CONSTRAINT line_ref FOREIGN KEY (order_id, line_no) REFERENCES parts.line (order_id, line_no));
