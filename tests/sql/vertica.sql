-- Vertica stand-in: the v_catalog views that the Vertica provider reads, over PostgreSQL's own catalog.
DROP SCHEMA IF EXISTS v_catalog CASCADE;
CREATE SCHEMA v_catalog;
CREATE VIEW v_catalog.columns AS
    SELECT c.table_schema, c.table_name, c.column_name, c.ordinal_position
    FROM information_schema.columns c JOIN information_schema.tables t USING (table_schema, table_name)
    WHERE t.table_type = 'BASE TABLE' AND c.table_schema NOT IN ('pg_catalog', 'information_schema', 'v_catalog');
CREATE VIEW v_catalog.view_columns AS
    SELECT c.table_schema, c.table_name, c.column_name, c.ordinal_position
    FROM information_schema.columns c JOIN information_schema.views v USING (table_schema, table_name)
    WHERE c.table_schema NOT IN ('pg_catalog', 'information_schema', 'v_catalog');
CREATE VIEW v_catalog.foreign_keys AS
    SELECT k.table_schema, k.table_name, k.column_name,
           u.table_schema AS reference_table_schema, u.table_name AS reference_table_name,
           u.column_name AS reference_column_name, 'f'::char(1) AS constraint_type
    FROM information_schema.table_constraints t
    JOIN information_schema.key_column_usage k USING (constraint_schema, constraint_name)
    JOIN information_schema.constraint_column_usage u USING (constraint_schema, constraint_name)
    WHERE t.constraint_type = 'FOREIGN KEY';
