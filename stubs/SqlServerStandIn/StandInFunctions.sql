-- Stand-in for SQL Server (none can be had here): helper functions and operators that give the
-- T-SQL the project sends its SQL Server meaning on PostgreSQL. Run by the stand-in at start,
-- once for schema public and once for schema dbo (__S__ is replaced by the schema name).
-- Every statement is idempotent.

-- '+' on strings: SQL Server concatenates (NULL when either side is NULL).
CREATE OR REPLACE FUNCTION __S__.sqlsrv_concat(a text, b text) RETURNS text
  LANGUAGE sql IMMUTABLE AS $$ SELECT a || b $$;
DO $$ BEGIN
  CREATE OPERATOR __S__.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = __S__.sqlsrv_concat);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;

-- IsNull(x,'')='' : '' converts to 0 for numbers, to 1900-01-01 for dates, and trailing
-- spaces do not count in string comparisons.
CREATE OR REPLACE FUNCTION __S__.sqlsrv_isblank(a text) RETURNS boolean
  LANGUAGE sql IMMUTABLE AS $$ SELECT a IS NULL OR rtrim(a, ' ') = '' $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_isblank(a timestamp) RETURNS boolean
  LANGUAGE sql IMMUTABLE AS $$ SELECT a IS NULL OR a = '1900-01-01' $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_isblank(a timestamptz) RETURNS boolean
  LANGUAGE sql STABLE AS $$ SELECT a IS NULL OR a = '1900-01-01'::timestamp $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_isblank(a date) RETURNS boolean
  LANGUAGE sql IMMUTABLE AS $$ SELECT a IS NULL OR a = '1900-01-01' $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_isblank(a boolean) RETURNS boolean
  LANGUAGE sql IMMUTABLE AS $$ SELECT a IS NULL OR NOT a $$;
-- IsNull(x,'') elsewhere: x with '' converted to x's type.
CREATE OR REPLACE FUNCTION __S__.sqlsrv_nz(a text) RETURNS text
  LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce(a, '') $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_nz(a timestamp) RETURNS timestamp
  LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce(a, '1900-01-01') $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_nz(a timestamptz) RETURNS timestamp
  LANGUAGE sql STABLE AS $$ SELECT coalesce(a::timestamp, '1900-01-01') $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_nz(a date) RETURNS timestamp
  LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce(a::timestamp, '1900-01-01') $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_nz(a boolean) RETURNS boolean
  LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce(a, false) $$;

-- Text to number the way SQL Server converts it ('' is 0, spaces are ignored).
CREATE OR REPLACE FUNCTION __S__.sqlsrv_tonum(a text) RETURNS numeric
  LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN trim(a) = '' THEN 0 ELSE trim(a)::numeric END $$;

DO $$
DECLARE t text; o text; f text; n text;
BEGIN
  FOREACH t IN ARRAY ARRAY['smallint', 'integer', 'bigint', 'numeric', 'real', 'double precision'] LOOP
    f := replace(t, ' ', '_');
    EXECUTE format('CREATE OR REPLACE FUNCTION __S__.sqlsrv_isblank(a %s) RETURNS boolean LANGUAGE sql IMMUTABLE AS $f$ SELECT a IS NULL OR a = 0 $f$', t);
    EXECUTE format('CREATE OR REPLACE FUNCTION __S__.sqlsrv_nz(a %s) RETURNS %s LANGUAGE sql IMMUTABLE AS $f$ SELECT coalesce(a, 0) $f$', t, t);
    -- LTRIM/RTRIM of a number give its digits.
    EXECUTE format('CREATE OR REPLACE FUNCTION __S__.ltrim(a %s) RETURNS text LANGUAGE sql IMMUTABLE AS $f$ SELECT a::text $f$', t);
    EXECUTE format('CREATE OR REPLACE FUNCTION __S__.rtrim(a %s) RETURNS text LANGUAGE sql IMMUTABLE AS $f$ SELECT a::text $f$', t);
    -- LEN/LEFT/RIGHT of a number work on its digits.
    EXECUTE format('CREATE OR REPLACE FUNCTION __S__.len(a %s) RETURNS integer LANGUAGE sql IMMUTABLE AS $f$ SELECT length(a::text) $f$', t);
    EXECUTE format('CREATE OR REPLACE FUNCTION __S__.left(a %s, n integer) RETURNS text LANGUAGE sql IMMUTABLE AS $f$ SELECT left(a::text, n) $f$', t);
    EXECUTE format('CREATE OR REPLACE FUNCTION __S__.right(a %s, n integer) RETURNS text LANGUAGE sql IMMUTABLE AS $f$ SELECT right(a::text, n) $f$', t);
  END LOOP;
  -- A string compared with a number is converted to the number.
  FOREACH t IN ARRAY ARRAY['smallint', 'integer', 'bigint', 'numeric'] LOOP
    f := replace(t, ' ', '_');
    FOREACH o IN ARRAY ARRAY['=', '<>', '<', '>', '<=', '>='] LOOP
      n := CASE o WHEN '=' THEN 'eq' WHEN '<>' THEN 'ne' WHEN '<' THEN 'lt' WHEN '>' THEN 'gt' WHEN '<=' THEN 'le' ELSE 'ge' END;
      EXECUTE format('CREATE OR REPLACE FUNCTION __S__.sqlsrv_cmp_%s_%s(a text, b %s) RETURNS boolean LANGUAGE sql IMMUTABLE AS $f$ SELECT __S__.sqlsrv_tonum(a) %s b $f$',
                     f, n, t, o);
      EXECUTE format('CREATE OR REPLACE FUNCTION __S__.sqlsrv_cmp2_%s_%s(a %s, b text) RETURNS boolean LANGUAGE sql IMMUTABLE AS $f$ SELECT a %s __S__.sqlsrv_tonum(b) $f$',
                     f, n, t, o);
      BEGIN
        EXECUTE format('CREATE OPERATOR __S__.%s (LEFTARG = text, RIGHTARG = %s, FUNCTION = __S__.sqlsrv_cmp_%s_%s)', o, t, f, n);
      EXCEPTION WHEN duplicate_function THEN NULL; END;
      BEGIN
        EXECUTE format('CREATE OPERATOR __S__.%s (LEFTARG = %s, RIGHTARG = text, FUNCTION = __S__.sqlsrv_cmp2_%s_%s)', o, t, f, n);
      EXCEPTION WHEN duplicate_function THEN NULL; END;
    END LOOP;
  END LOOP;
  -- A bit column compared with 1 or 0.
  FOREACH o IN ARRAY ARRAY['=', '<>'] LOOP
    n := CASE o WHEN '=' THEN 'eq' ELSE 'ne' END;
    EXECUTE format('CREATE OR REPLACE FUNCTION __S__.sqlsrv_bcmp_%s(a boolean, b integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $f$ SELECT a %s (b <> 0) $f$', n, o);
    EXECUTE format('CREATE OR REPLACE FUNCTION __S__.sqlsrv_bcmp2_%s(a integer, b boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $f$ SELECT (a <> 0) %s b $f$', n, o);
    BEGIN
      EXECUTE format('CREATE OPERATOR __S__.%s (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = __S__.sqlsrv_bcmp_%s)', o, n);
    EXCEPTION WHEN duplicate_function THEN NULL; END;
    BEGIN
      EXECUTE format('CREATE OPERATOR __S__.%s (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = __S__.sqlsrv_bcmp2_%s)', o, n);
    EXCEPTION WHEN duplicate_function THEN NULL; END;
  END LOOP;
END $$;

-- STR(n [, length [, decimals]]): right-justified in length (10) characters, '*' when too long.
CREATE OR REPLACE FUNCTION __S__.str(v double precision, len integer DEFAULT 10, decimals integer DEFAULT 0) RETURNS text
  LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN length(s) > len THEN repeat('*', len) ELSE lpad(s, len) END
  FROM (SELECT round(v::numeric, greatest(least(decimals, 16), 0))::text AS s) x $$;

-- LEN ignores trailing spaces.
CREATE OR REPLACE FUNCTION __S__.len(a text) RETURNS integer
  LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim(a, ' ')) $$;
CREATE OR REPLACE FUNCTION __S__.charindex(f text, s text) RETURNS integer
  LANGUAGE sql IMMUTABLE AS $$ SELECT strpos(s, f) $$;
CREATE OR REPLACE FUNCTION __S__.year(d timestamp) RETURNS integer
  LANGUAGE sql IMMUTABLE AS $$ SELECT extract(year FROM d)::integer $$;
CREATE OR REPLACE FUNCTION __S__.month(d timestamp) RETURNS integer
  LANGUAGE sql IMMUTABLE AS $$ SELECT extract(month FROM d)::integer $$;
CREATE OR REPLACE FUNCTION __S__.day(d timestamp) RETURNS integer
  LANGUAGE sql IMMUTABLE AS $$ SELECT extract(day FROM d)::integer $$;

-- CONVERT(varchar, date, style) for the usual styles; other values are converted as text.
CREATE OR REPLACE FUNCTION __S__.sqlsrv_fmt(d timestamp, style integer) RETURNS text
  LANGUAGE sql IMMUTABLE AS $$
  SELECT to_char(d, CASE style
    WHEN 1 THEN 'MM/DD/YY' WHEN 101 THEN 'MM/DD/YYYY'
    WHEN 2 THEN 'YY.MM.DD' WHEN 102 THEN 'YYYY.MM.DD'
    WHEN 11 THEN 'YY/MM/DD' WHEN 111 THEN 'YYYY/MM/DD'
    WHEN 12 THEN 'YYMMDD' WHEN 112 THEN 'YYYYMMDD'
    WHEN 8 THEN 'HH24:MI:SS' WHEN 108 THEN 'HH24:MI:SS'
    WHEN 23 THEN 'YYYY-MM-DD'
    WHEN 20 THEN 'YYYY-MM-DD HH24:MI:SS' WHEN 120 THEN 'YYYY-MM-DD HH24:MI:SS'
    WHEN 21 THEN 'YYYY-MM-DD HH24:MI:SS.MS' WHEN 121 THEN 'YYYY-MM-DD HH24:MI:SS.MS'
    WHEN 126 THEN 'YYYY-MM-DD"T"HH24:MI:SS.MS'
    ELSE 'YYYY-MM-DD HH24:MI:SS' END) $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_fmt(d date, style integer) RETURNS text
  LANGUAGE sql IMMUTABLE AS $$ SELECT __S__.sqlsrv_fmt(d::timestamp, style) $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_fmt(d timestamptz, style integer) RETURNS text
  LANGUAGE sql STABLE AS $$ SELECT __S__.sqlsrv_fmt(d::timestamp, style) $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_fmt(a text, style integer) RETURNS text
  LANGUAGE sql IMMUTABLE AS $$ SELECT a $$;
CREATE OR REPLACE FUNCTION __S__.sqlsrv_fmt(a anyelement, style integer) RETURNS text
  LANGUAGE sql IMMUTABLE AS $$ SELECT a::text $$;
