-- T-SQL built-ins that the library's SQL calls, installed by the SQL Server stand-in into the database
-- it serves (once per database, at the first login).
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS
$$ SELECT date_trunc('milliseconds', localtimestamp)::timestamp $$;
CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim($1)) $$;
CREATE OR REPLACE FUNCTION year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(year FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(month FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(day FROM $1)::integer $$;
CREATE OR REPLACE FUNCTION dateadd(part text, n numeric, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT d + CASE lower(part)
    WHEN 'yy' THEN make_interval(years => n::int) WHEN 'yyyy' THEN make_interval(years => n::int) WHEN 'year' THEN make_interval(years => n::int)
    WHEN 'mm' THEN make_interval(months => n::int) WHEN 'm' THEN make_interval(months => n::int) WHEN 'month' THEN make_interval(months => n::int)
    WHEN 'wk' THEN make_interval(weeks => n::int) WHEN 'ww' THEN make_interval(weeks => n::int) WHEN 'week' THEN make_interval(weeks => n::int)
    WHEN 'hh' THEN make_interval(hours => n::int) WHEN 'hour' THEN make_interval(hours => n::int)
    WHEN 'mi' THEN make_interval(mins => n::int) WHEN 'n' THEN make_interval(mins => n::int) WHEN 'minute' THEN make_interval(mins => n::int)
    WHEN 'ss' THEN make_interval(secs => n) WHEN 's' THEN make_interval(secs => n) WHEN 'second' THEN make_interval(secs => n)
    ELSE make_interval(days => n::int) END $$;
CREATE OR REPLACE FUNCTION datediff(part text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE
    WHEN lower(part) IN ('yy', 'yyyy', 'year') THEN extract(year FROM b)::int - extract(year FROM a)::int
    WHEN lower(part) IN ('mm', 'm', 'month') THEN (extract(year FROM b)::int * 12 + extract(month FROM b)::int) - (extract(year FROM a)::int * 12 + extract(month FROM a)::int)
    WHEN lower(part) IN ('hh', 'hour') THEN (extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600)::int
    WHEN lower(part) IN ('mi', 'n', 'minute') THEN (extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::int
    WHEN lower(part) IN ('ss', 's', 'second') THEN extract(epoch FROM date_trunc('second', b) - date_trunc('second', a))::int
    ELSE b::date - a::date END $$;
CREATE OR REPLACE FUNCTION mssql_bool_int_eq(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $1 = ($2 <> 0) $$;
CREATE OR REPLACE FUNCTION mssql_int_bool_eq(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $2 = ($1 <> 0) $$;
CREATE OR REPLACE FUNCTION mssql_bool_int_ne(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $1 <> ($2 <> 0) $$;
CREATE OR REPLACE VIEW information_schema_tables AS
  SELECT 'dbo'::citext AS table_schema, table_name::citext AS table_name, table_type::citext AS table_type
  FROM information_schema.tables WHERE table_schema NOT IN ('pg_catalog', 'information_schema');
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
  END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '=' AND oprleft = 'boolean'::regtype AND oprright = 'integer'::regtype) THEN
    CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = mssql_bool_int_eq);
    CREATE OPERATOR = (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = mssql_int_bool_eq);
    CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = mssql_bool_int_ne);
  END IF;
END $$;
-- bit columns are boolean here; T-SQL writes 0 and 1 into them.
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;
