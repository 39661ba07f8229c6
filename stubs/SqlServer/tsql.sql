-- Stand-in for SQL Server: the T-SQL built-ins the program calls, in PostgreSQL.
-- SqlServer.exe runs this file at start; it can run again and again.
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT localtimestamp(3)';

-- datediff counts the boundaries crossed between a and b, as T-SQL does.
CREATE OR REPLACE FUNCTION datediff(part text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN lower(part) IN ('day', 'dd', 'd') THEN b::date - a::date
        WHEN lower(part) IN ('month', 'mm', 'm') THEN
            ((date_part('year', b) - date_part('year', a)) * 12 + date_part('month', b) - date_part('month', a))::integer
        WHEN lower(part) IN ('year', 'yy', 'yyyy') THEN (date_part('year', b) - date_part('year', a))::integer END $$;

CREATE OR REPLACE FUNCTION datepart(part text, d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT date_part(CASE WHEN lower(part) IN ('dy', 'dayofyear', 'y') THEN 'doy' WHEN lower(part) IN ('dd', 'd') THEN 'day'
        WHEN lower(part) IN ('mm', 'm') THEN 'month' WHEN lower(part) IN ('yy', 'yyyy') THEN 'year' ELSE lower(part) END, d)::integer $$;

-- T-SQL joins strings with +.
CREATE OR REPLACE FUNCTION tsql_concat(a text, b text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT a || b';
DO $$ BEGIN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);
EXCEPTION WHEN duplicate_function THEN NULL;
END $$;
