DROP VIEW IF EXISTS customer_orders;
DROP TABLE IF EXISTS orders;
DROP TABLE IF EXISTS customer;
CREATE TABLE customer (id int PRIMARY KEY, name varchar(40) NOT NULL, joined date) ENGINE=InnoDB;
CREATE TABLE orders (id int PRIMARY KEY, customer_id int NOT NULL, amount decimal(10,2),
    FOREIGN KEY (customer_id) REFERENCES customer (id)) ENGINE=InnoDB;
CREATE VIEW customer_orders AS SELECT c.name, o.amount FROM customer c JOIN orders o ON o.customer_id = c.id;
INSERT INTO customer VALUES (1, 'Ann', '2026-01-05'), (2, 'Bob', '2026-02-10');
INSERT INTO orders VALUES (10, 1, 12.50), (11, 1, 7.25), (12, 2, 100.00);
