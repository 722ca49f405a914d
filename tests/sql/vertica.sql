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
    SELECT c.conname::text AS constraint_name, fn.nspname::text AS table_schema, f.relname::text AS table_name,
           fa.attname::text AS column_name, rn.nspname::text AS reference_table_schema,
           r.relname::text AS reference_table_name, ra.attname::text AS reference_column_name, 'f'::char(1) AS constraint_type
    FROM pg_constraint c, generate_subscripts(c.conkey, 1) AS k(i),
         pg_class f, pg_namespace fn, pg_attribute fa, pg_class r, pg_namespace rn, pg_attribute ra
    WHERE c.contype = 'f' AND f.oid = c.conrelid AND fn.oid = f.relnamespace AND fa.attrelid = f.oid AND fa.attnum = c.conkey[k.i]
      AND r.oid = c.confrelid AND rn.oid = r.relnamespace AND ra.attrelid = r.oid AND ra.attnum = c.confkey[k.i];
