-- Stand-in for SQL Server (none can be had here): helper functions and the operator that give the
-- T-SQL the project sends its SQL Server meaning on PostgreSQL. Run by the stand-in at start, in
-- schema public. Every statement is idempotent.

-- '+' on strings: SQL Server concatenates (NULL when either side is NULL).
CREATE OR REPLACE FUNCTION sqlsrv_concat(a text, b text) RETURNS text
  LANGUAGE sql IMMUTABLE AS $$ SELECT a || b $$;
DO $$ BEGIN
  CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = sqlsrv_concat);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;

-- IsNull(x,'')='' : '' converts to 0 for numbers, to 1900-01-01 for dates, and trailing
-- spaces do not count in string comparisons.
CREATE OR REPLACE FUNCTION sqlsrv_isblank(a text) RETURNS boolean
  LANGUAGE sql IMMUTABLE AS $$ SELECT a IS NULL OR rtrim(a, ' ') = '' $$;
CREATE OR REPLACE FUNCTION sqlsrv_isblank(a timestamp) RETURNS boolean
  LANGUAGE sql IMMUTABLE AS $$ SELECT a IS NULL OR a = '1900-01-01' $$;
CREATE OR REPLACE FUNCTION sqlsrv_isblank(a numeric) RETURNS boolean
  LANGUAGE sql IMMUTABLE AS $$ SELECT a IS NULL OR a = 0 $$;

-- STR(n): right-justified in 10 characters.
CREATE OR REPLACE FUNCTION str(v double precision) RETURNS text
  LANGUAGE sql IMMUTABLE AS $$ SELECT lpad(round(v)::text, 10) $$;

-- LTRIM of a number (smallint or int) gives its digits.
CREATE OR REPLACE FUNCTION ltrim(a integer) RETURNS text
  LANGUAGE sql IMMUTABLE AS $$ SELECT a::text $$;
