-- Stand-in for Microsoft ADO (the ADODB COM library) over PostgreSQL/Npgsql: the SQL Server
-- functions, operators and views the program's SQL uses, for PostgreSQL 15. The ADODB stand-in
-- (SqlServerDialect.vb) only rewrites syntax; what can be done in the database is here.
--
-- Order: run this file first, then database/schema.sql (the schema uses citext, and SQL
-- functions in it may call getdate() or isnull()). It can be run again; it replaces its objects.
-- Needs the citext extension (contrib; trusted, so a database owner may create it).
--
-- Conventions the schema must follow, so that the data behaves as on SQL Server:
--   * Text columns (char, varchar, nvarchar, text) are citext: =, <>, IN, LIKE and ORDER BY
--     then ignore case, as under SQL Server's case-insensitive collation (the program
--     upper-cases whole statements in retornarValorConsulta).
--   * bit columns are smallint holding 0/1, and smallint is used for nothing else (SQL Server
--     tinyint/smallint become integer). The SQL compares and sets them with 1 and 0 as written;
--     the ADODB stand-in reads every smallint value as Boolean, as ADO reads bit.
--   * datetime/smalldatetime -> timestamp (no time zone); image/varbinary -> bytea;
--     money/decimal/numeric -> numeric; identifiers unquoted (they fold to lower case).
--   * Date literals: each ADODB connection sets DateStyle 'ISO, DMY', so 'dd-MM-yyyy',
--     'dd/MM/yyyy', 'yyyy-MM-dd', 'yyyyMMdd HH:mm:ss' and 'yyMMdd' all read as SQL Server's dmy.
--   * Procedures called with EXEC may be procedures (CALL) or functions (SELECT * FROM); the
--     stand-in looks the kind up in pg_proc.

CREATE EXTENSION IF NOT EXISTS citext;

-- GETDATE(): the statement's start time, local, like SQL Server's per-statement value.
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp
    LANGUAGE sql STABLE AS $$ SELECT statement_timestamp()::timestamp $$;

-- ISNULL(a, b). The text overloads make ISNULL(text_col, '') and ISNULL(text_col, 0) work
-- (SQL Server converts b to a's type); other types meet in the polymorphic one.
CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;
CREATE OR REPLACE FUNCTION isnull(text, text) RETURNS text
    LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;
CREATE OR REPLACE FUNCTION isnull(text, integer) RETURNS text
    LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2::text) $$;

-- FORMAT(date, '.NET pattern') for the patterns used: yyyy yy MM dd HH mm ss. The rewriter
-- renames FORMAT( to this, since an overload of PostgreSQL's own format() makes
-- format('%s', 'x') ambiguous.
CREATE OR REPLACE FUNCTION sqlserver_format(timestamp, text) RETURNS text
    LANGUAGE sql STABLE AS $$
    SELECT to_char($1, replace(replace(replace(replace(replace(replace($2,
        'yyyy', 'YYYY'), 'yy', 'YY'), 'dd', 'DD'), 'HH', 'HH24'), 'mm', 'MI'), 'ss', 'SS'))
$$;

-- '+' between strings is concatenation (NULL + 'x' is NULL, as with CONCAT_NULL_YIELDS_NULL).
DO $$ BEGIN
    IF NOT EXISTS (SELECT FROM pg_operator WHERE oprname = '+'
                   AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
        CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
    END IF;
END $$;

-- @@IDENTITY: the last value a sequence (an identity column) gave in this session, or NULL.
CREATE OR REPLACE FUNCTION sqlserver_identity() RETURNS bigint
    LANGUAGE plpgsql VOLATILE AS $$
BEGIN
    RETURN lastval();
EXCEPTION WHEN object_not_in_prerequisite_state THEN
    RETURN NULL;
END $$;

-- DBCC USEROPTIONS: rows "Set Option" / value; dateformat follows DateStyle (dmy here).
CREATE OR REPLACE VIEW sqlserver_useroptions AS
SELECT * FROM (VALUES
    ('textsize', '2147483647'),
    ('language', 'us_english'),
    ('dateformat', lower(trim(split_part(current_setting('DateStyle'), ',', 2)))),
    ('datefirst', '7'),
    ('isolation level', 'read committed')) AS o("Set Option", value);

-- master..sysprocesses / master..sysdatabases (master.dbo.x loses "dbo." in the rewrite).
-- The ADODB stand-in sets application_name to "program|process id"; other clients show their
-- application_name and their backend's pid.
CREATE SCHEMA IF NOT EXISTS master;

CREATE OR REPLACE VIEW master.sysdatabases AS
SELECT oid::integer AS dbid, datname::citext AS name
FROM pg_database;

CREATE OR REPLACE VIEW master.sysprocesses AS
SELECT pid AS spid,
       datid::integer AS dbid,
       coalesce(client_hostname, host(client_addr), '')::citext AS hostname,
       split_part(application_name, '|', 1)::citext AS program_name,
       coalesce(nullif(split_part(application_name, '|', 2), ''), pid::text)::citext AS hostprocess,
       usename::citext AS loginame
FROM pg_stat_activity
WHERE backend_type = 'client backend';

-- DB_NAME(): the current database.
CREATE OR REPLACE FUNCTION db_name() RETURNS text
    LANGUAGE sql STABLE AS $$ SELECT current_database()::text $$;
