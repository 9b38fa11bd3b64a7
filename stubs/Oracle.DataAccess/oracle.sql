-- Part of the Oracle stand-in (OracleClient.vb): what SEPA's Oracle SQL needs of the database
-- and PostgreSQL does not do by itself. Applied to the database after src/schema.sql.

CREATE SCHEMA oracle;

-- NVL(value, default): the default where the value is null.
CREATE FUNCTION oracle.nvl(anycompatible, anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';

-- SUBSTR(text, start, length): Oracle reads start 0 as 1.
CREATE FUNCTION oracle.substr(text, integer, integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.substr($1, CASE WHEN $2 = 0 THEN 1 ELSE $2 END, $3)';

-- The functions above come before PostgreSQL's own; dates bound as text are read day first,
-- as the program's Oracle session reads dd/MM/yyyy.
DO $$
BEGIN
    EXECUTE format('ALTER DATABASE %I SET search_path = oracle, pg_catalog, public', current_database());
    EXECUTE format('ALTER DATABASE %I SET DateStyle = ''ISO, DMY''', current_database());
END
$$;
