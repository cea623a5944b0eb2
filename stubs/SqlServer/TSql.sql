-- Part of the stand-in for Microsoft SQL Server (stubs/SqlServer): the T-SQL built-ins and
-- behaviours that the library's statements need, done in PostgreSQL. TSql.vb rewrites CONVERT,
-- DATEADD, DATEPART, TOP and EXEC into what is defined here. Loaded before db/Schema.sql.

-- Dates in literals are read month first (mm/dd/yyyy), as SQL Server does for us_english.
DO $$ BEGIN EXECUTE format('ALTER DATABASE %I SET DateStyle = ''ISO, MDY''', current_database()); END $$;
SET DateStyle = 'ISO, MDY';

CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT localtimestamp(3)';

CREATE FUNCTION isnull(anyelement, anyelement) RETURNS anyelement LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';

-- CONVERT(varchar(n), expr, style) with the styles 101 mm/dd/yyyy, 112 yyyymmdd, 121 yyyy-mm-dd hh:mi:ss.mmm.
CREATE FUNCTION tsql_varchar(timestamp, integer, integer) RETURNS text LANGUAGE sql STABLE
    AS $$SELECT left(to_char($1, CASE $3 WHEN 101 THEN 'MM/DD/YYYY' WHEN 112 THEN 'YYYYMMDD'
                                      WHEN 121 THEN 'YYYY-MM-DD HH24:MI:SS.MS' ELSE 'Mon DD YYYY HH12:MIAM' END), $2)$$;
CREATE FUNCTION tsql_varchar(text, integer, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT left($1, $2)';
CREATE FUNCTION tsql_datetime(text) RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT $1::timestamp';

CREATE FUNCTION tsql_dateadd(text, integer, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE
    AS $$SELECT $3 + $2 * CASE lower($1) WHEN 'd' THEN interval '1 day' WHEN 'dd' THEN interval '1 day'
                                      WHEN 'day' THEN interval '1 day' WHEN 'ww' THEN interval '7 days'
                                      WHEN 'wk' THEN interval '7 days' WHEN 'week' THEN interval '7 days'
                                      WHEN 'm' THEN interval '1 month' WHEN 'mm' THEN interval '1 month'
                                      WHEN 'month' THEN interval '1 month' WHEN 'yy' THEN interval '1 year'
                                      WHEN 'yyyy' THEN interval '1 year' WHEN 'year' THEN interval '1 year' END$$;
CREATE FUNCTION tsql_dateadd(text, integer, text) RETURNS timestamp LANGUAGE sql STABLE
    AS 'SELECT tsql_dateadd($1, $2, $3::timestamp)';
-- DATEPART(dw, date) counts Sunday as 1.
CREATE FUNCTION tsql_datepart(text, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE
    AS $$SELECT CASE WHEN lower($1) IN ('dw', 'weekday') THEN extract(dow FROM $2)::integer + 1
                     ELSE date_part($1, $2)::integer END$$;

-- '+' joins text, and adds days to a datetime.
CREATE FUNCTION tsql_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);
CREATE FUNCTION tsql_add_days(timestamp, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$SELECT $1 + $2 * interval '1 day'$$;
CREATE OPERATOR + (LEFTARG = timestamp, RIGHTARG = integer, FUNCTION = tsql_add_days);

-- bit columns compared with 0/1, and given 0/1 in INSERT ... VALUES.
CREATE FUNCTION tsql_bit_eq(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE FUNCTION tsql_bit_ne(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> ($2 <> 0)';
CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_bit_eq, NEGATOR = <>);
CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_bit_ne, NEGATOR = =);
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;

-- datetime compared with text: the text is read as a date.
DO $$
DECLARE
    op text[];
BEGIN
    FOREACH op SLICE 1 IN ARRAY ARRAY[['=', 'eq'], ['<>', 'ne'], ['<', 'lt'], ['<=', 'le'], ['>', 'gt'], ['>=', 'ge']] LOOP
        EXECUTE format('CREATE FUNCTION tsql_dtm_%s(timestamp, text) RETURNS boolean LANGUAGE sql STABLE AS ''SELECT $1 %s $2::timestamp''', op[2], op[1]);
        EXECUTE format('CREATE OPERATOR %s (LEFTARG = timestamp, RIGHTARG = text, FUNCTION = tsql_dtm_%s)', op[1], op[2]);
    END LOOP;
END $$;
