-- SQL Server stand-in, T-SQL side: PostgreSQL definitions that give the rewritten T-SQL what SQL
-- Server has built in (GETDATE, LEN, REPLICATE, STR, CHARINDEX, DATEADD/DATEDIFF, CONVERT styles,
-- text + text, the implicit conversions between text, numbers and dates, dd/mm/yyyy dates).
-- start.sh runs it with psql on each start: every statement can run again.

DO $$ BEGIN EXECUTE format('ALTER DATABASE %I SET datestyle TO ''ISO, DMY''', current_database()); END $$;

CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp(3) LANGUAGE sql VOLATILE AS 'SELECT clock_timestamp()::timestamp(3)';
CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE OR REPLACE FUNCTION len(numeric) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length($1::text)';
CREATE OR REPLACE FUNCTION rtrim(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';
CREATE OR REPLACE FUNCTION ltrim(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';
CREATE OR REPLACE FUNCTION replicate(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $2 < 0 THEN NULL ELSE repeat($1, $2) END';
CREATE OR REPLACE FUNCTION replicate(text, numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT replicate($1, trunc($2)::integer)';
CREATE OR REPLACE FUNCTION charindex(text, text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT strpos($2, $1)';
CREATE OR REPLACE FUNCTION str(numeric, integer DEFAULT 10, integer DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE
  AS 'SELECT CASE WHEN length(round($1, $3)::text) > $2 THEN repeat(''*'', $2) ELSE lpad(round($1, $3)::text, $2) END';
CREATE OR REPLACE FUNCTION object_id(text, text DEFAULT NULL) RETURNS integer LANGUAGE sql STABLE AS $f$
  SELECT coalesce(to_regclass(n)::oid::integer, (SELECT min(oid)::integer FROM pg_proc WHERE proname = n))
  FROM (SELECT lower(replace(replace(regexp_replace($1, '^(dbo|\[dbo\])\.', '', 'i'), '[', ''), ']', '')) AS n) x$f$;

-- CONVERT(VARCHAR, x, style): the styles the project uses (103 dd/mm/yyyy, 108 hh:mi:ss); else SQL Server's default.
CREATE OR REPLACE FUNCTION tsql_style(timestamp, integer) RETURNS text LANGUAGE sql STABLE
  AS $f$SELECT to_char($1, CASE $2 WHEN 103 THEN 'DD/MM/YYYY' WHEN 108 THEN 'HH24:MI:SS' ELSE 'Mon DD YYYY HH12:MIAM' END)$f$;
CREATE OR REPLACE FUNCTION tsql_style(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1';
CREATE OR REPLACE FUNCTION tsql_style(numeric, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';

-- A number used as a datetime is days since 1900-01-01, as in SQL Server (the rewriter wraps number
-- literals given to DATEADD/DATEDIFF in tsql_day).
CREATE OR REPLACE FUNCTION tsql_day(numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE
  AS $f$SELECT timestamp '1900-01-01' + $1 * interval '1 day'$f$;
CREATE OR REPLACE FUNCTION dateadd(text, numeric, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE
  AS $f$SELECT $3 + trunc($2) * ('1 ' || $1)::interval$f$;
CREATE OR REPLACE FUNCTION datediff(text, timestamp, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $f$
  SELECT CASE $1
    WHEN 'year' THEN extract(year FROM $3) - extract(year FROM $2)
    WHEN 'month' THEN (extract(year FROM $3) - extract(year FROM $2)) * 12 + extract(month FROM $3) - extract(month FROM $2)
    WHEN 'day' THEN $3::date - $2::date
    ELSE extract(epoch FROM date_trunc($1, $3) - date_trunc($1, $2)) / CASE $1 WHEN 'hour' THEN 3600 WHEN 'minute' THEN 60 ELSE 1 END
    END::integer$f$;
CREATE OR REPLACE FUNCTION datepart(text, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE
  AS $f$SELECT CASE $1 WHEN 'dow' THEN date_part('dow', $2) + 1 ELSE date_part($1, $2) END::integer$f$;

CREATE OR REPLACE FUNCTION rtrim(timestamp) RETURNS text LANGUAGE sql STABLE AS 'SELECT tsql_style($1, 0)';
CREATE OR REPLACE FUNCTION ltrim(timestamp) RETURNS text LANGUAGE sql STABLE AS 'SELECT tsql_style($1, 0)';

CREATE OR REPLACE FUNCTION year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT date_part(''year'', $1)::integer';
CREATE OR REPLACE FUNCTION month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT date_part(''month'', $1)::integer';
CREATE OR REPLACE FUNCTION day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT date_part(''day'', $1)::integer';

-- ISNULL(x, literal): the result has x's type, the literal converted to it ('' or a number as a datetime: 1900-01-01 + days).
CREATE OR REPLACE FUNCTION tsql_isnull(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
CREATE OR REPLACE FUNCTION tsql_isnull(numeric, text) RETURNS numeric LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2::numeric)';
CREATE OR REPLACE FUNCTION tsql_isnull(integer, text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2::numeric::integer)';
CREATE OR REPLACE FUNCTION tsql_isnull(smallint, text) RETURNS smallint LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2::numeric::smallint)';
CREATE OR REPLACE FUNCTION tsql_isnull(bigint, text) RETURNS bigint LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2::numeric::bigint)';
CREATE OR REPLACE FUNCTION tsql_isnull(double precision, text) RETURNS double precision LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2::double precision)';
CREATE OR REPLACE FUNCTION tsql_isnull(timestamp, text) RETURNS timestamp LANGUAGE sql STABLE AS $f$
  SELECT coalesce($1, CASE WHEN $2 = '' THEN timestamp '1900-01-01' WHEN $2 ~ '^-?[0-9.]+$' THEN tsql_day($2::numeric) ELSE $2::timestamp END)$f$;

-- Operators: text + text concatenates; comparisons between text and numbers or dates convert the
-- text, between a datetime and a number the number (SQL Server's implicit conversions);
-- datetime + number adds days.
CREATE OR REPLACE FUNCTION tsql_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
CREATE OR REPLACE FUNCTION tsql_add_days(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $f$SELECT $1 + $2 * interval '1 day'$f$;
CREATE OR REPLACE FUNCTION tsql_sub_days(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $f$SELECT $1 - $2 * interval '1 day'$f$;
DO $$
DECLARE
  op text; fn text; l text; r text; conv_l text; conv_r text;
  ops text[] := ARRAY['=','<>','<','>','<=','>='];
  names text[] := ARRAY['eq','ne','lt','gt','le','ge'];
  pairs text[][] := ARRAY[
    ['text','numeric','$1::numeric','$2'], ['numeric','text','$1','$2::numeric'],
    ['text','timestamp','$1::timestamp','$2'], ['timestamp','text','$1','$2::timestamp'],
    ['timestamp','numeric','$1','tsql_day($2)'], ['numeric','timestamp','tsql_day($1)','$2']];
BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'text'::regtype AND oprright = 'text'::regtype) THEN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);
  END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = 'timestamp'::regtype AND oprright = 'numeric'::regtype) THEN
    CREATE OPERATOR + (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = tsql_add_days);
  END IF;
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '-' AND oprleft = 'timestamp'::regtype AND oprright = 'numeric'::regtype) THEN
    CREATE OPERATOR - (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = tsql_sub_days);
  END IF;
  FOR p IN 1 .. array_length(pairs, 1) LOOP
    l := pairs[p][1]; r := pairs[p][2]; conv_l := pairs[p][3]; conv_r := pairs[p][4];
    FOR i IN 1 .. 6 LOOP
      op := ops[i];
      fn := format('tsql_%s_%s_%s', left(l, 4), names[i], left(r, 4));
      EXECUTE format('CREATE OR REPLACE FUNCTION %I(%s, %s) RETURNS boolean LANGUAGE sql STABLE AS %L',
                     fn, l, r, format('SELECT %s %s %s', conv_l, op, conv_r));
      IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = op AND oprleft = l::regtype AND oprright = r::regtype) THEN
        EXECUTE format('CREATE OPERATOR %s (LEFTARG = %s, RIGHTARG = %s, FUNCTION = %I)', op, l, r, fn);
      END IF;
    END LOOP;
  END LOOP;
END $$;

-- Text assigned to a number or date column (INSERT/UPDATE) converts, as in SQL Server.
DO $$
DECLARE s text; d text;
BEGIN
  FOREACH s IN ARRAY ARRAY['text', 'character varying', 'character'] LOOP
    FOREACH d IN ARRAY ARRAY['numeric', 'integer', 'smallint', 'bigint', 'double precision', 'real', 'timestamp without time zone', 'date'] LOOP
      IF NOT EXISTS (SELECT 1 FROM pg_cast WHERE castsource = s::regtype AND casttarget = d::regtype) THEN
        EXECUTE format('CREATE CAST (%s AS %s) WITH INOUT AS ASSIGNMENT', s, d);
      END IF;
    END LOOP;
  END LOOP;
END $$;
