-- Stand-in for the Office Line data layer: SQL Server compatibility objects for PostgreSQL 15, so the
-- add-on's T-SQL runs with only the rewrites of SqlDialect (stubs/OfficeLine/Data.vb).
CREATE EXTENSION IF NOT EXISTS citext;

CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';

CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp
    LANGUAGE sql STABLE AS 'SELECT localtimestamp';

-- DATEDIFF counts the boundaries of the datepart crossed between the two values.
CREATE OR REPLACE FUNCTION datediff(text, timestamp, timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE lower($1)
        WHEN 'year' THEN extract(year FROM $3) - extract(year FROM $2)
        WHEN 'month' THEN (extract(year FROM $3) - extract(year FROM $2)) * 12 + extract(month FROM $3) - extract(month FROM $2)
        WHEN 'day' THEN $3::date - $2::date
        WHEN 'hour' THEN (extract(epoch FROM date_trunc('hour', $3) - date_trunc('hour', $2)) / 3600)::int
        WHEN 'minute' THEN (extract(epoch FROM date_trunc('minute', $3) - date_trunc('minute', $2)) / 60)::int
        WHEN 'second' THEN extract(epoch FROM date_trunc('second', $3) - date_trunc('second', $2))::int
    END::int $$;

-- CONVERT(datetime, '..') arrives as CAST('..' AS datetime).
DO $$ BEGIN
    CREATE DOMAIN datetime AS timestamp;
EXCEPTION WHEN duplicate_object THEN NULL;
END $$;

-- varchar = int (KHKMandanten.Wert=3): SQL Server compares the text as a number.
CREATE OR REPLACE FUNCTION citext_eq_int(citext, int) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN $1::text ~ '^\s*[-+]?[0-9]+\s*$' THEN trim($1::text)::numeric = $2 ELSE false END $$;
DO $$ BEGIN
    CREATE OPERATOR = (LEFTARG = citext, RIGHTARG = int, FUNCTION = citext_eq_int);
EXCEPTION WHEN duplicate_function THEN NULL;
END $$;

CREATE SCHEMA IF NOT EXISTS sys;

CREATE OR REPLACE VIEW sys.tables AS
    SELECT c.relname::text::citext AS name, n.nspname::text AS schema_name
    FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
    WHERE c.relkind IN ('r', 'p') AND n.nspname = 'public';

CREATE OR REPLACE VIEW sys.views AS
    SELECT c.relname::text::citext AS name, n.nspname::text AS schema_name
    FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
    WHERE c.relkind IN ('v', 'm') AND n.nspname = 'public';

CREATE OR REPLACE VIEW sys.procedures AS
    SELECT p.proname::text::citext AS name, n.nspname::text AS schema_name
    FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace
    WHERE p.prokind IN ('f', 'p') AND n.nspname = 'public';

CREATE OR REPLACE VIEW sys.information_schema_tables AS
    SELECT table_catalog::text AS table_catalog, table_schema::text AS table_schema,
           table_name::text::citext AS table_name, table_type::text AS table_type
    FROM information_schema.tables WHERE table_schema = 'public';
