DROP VIEW IF EXISTS customer_orders;
DROP TABLE IF EXISTS line_note;
DROP TABLE IF EXISTS line;
DROP TABLE IF EXISTS orders;
DROP TABLE IF EXISTS customer;
CREATE TABLE customer (id int PRIMARY KEY, name varchar(40) NOT NULL, joined date) ENGINE=InnoDB;
CREATE TABLE orders (id int PRIMARY KEY, customer_id int NOT NULL, amount decimal(10,2),
    FOREIGN KEY (customer_id) REFERENCES customer (id)) ENGINE=InnoDB;
CREATE VIEW customer_orders AS SELECT c.name, o.amount FROM customer c JOIN orders o ON o.customer_id = c.id;
INSERT INTO customer VALUES (1, 'Ann', '2026-01-05'), (2, 'Bob', '2026-02-10');
INSERT INTO orders VALUES (10, 1, 12.50), (11, 1, 7.25), (12, 2, 100.00);
CREATE TABLE line (order_id int, line_no int, PRIMARY KEY (order_id, line_no)) ENGINE=InnoDB;
CREATE TABLE line_note (line_no int, order_id int,
    CONSTRAINT line_ref FOREIGN KEY (order_id, line_no) REFERENCES line (order_id, line_no)) ENGINE=InnoDB;
