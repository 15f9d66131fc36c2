-- SQL Server compatibility for PostgreSQL 15, loaded before the schema.
-- The given T-SQL reaches PostgreSQL through the CMSDLL.DatabaseLayer stand-in, which rewrites
-- the syntax PostgreSQL cannot take (TOP, [name], CONVERT, DATEADD, UPDATE/DELETE ... JOIN, IF).
-- This script supplies the rest: types, the + string operator and T-SQL functions.

CREATE EXTENSION IF NOT EXISTS citext;

-- Text columns: declare them as plain "nvarchar" (no length: a domain takes no type modifier).
-- It compares without case, as SQL Server does. "varchar" and "text" are PostgreSQL's own
-- types and stay case-sensitive, so the schema should not use them for the app's text.
CREATE DOMAIN nvarchar AS citext;

-- String concatenation with +. Numeric + is untouched. citext + citext stays citext, so a
-- built key such as CAST(InfoID AS NVARCHAR) + '|' + Version still compares without case.
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
CREATE FUNCTION nvcat(citext, citext) RETURNS citext LANGUAGE sql IMMUTABLE
  AS $$ SELECT ($1::text || $2::text)::citext $$;
CREATE OPERATOR + (LEFTARG = citext, RIGHTARG = citext, FUNCTION = nvcat);

-- citext against a text value (an Npgsql string parameter, or text built by a function)
-- compares without case too.
CREATE FUNCTION nveq(citext, text) RETURNS boolean LANGUAGE sql IMMUTABLE
  AS $$ SELECT $1 = $2::citext $$;
CREATE FUNCTION nvne(citext, text) RETURNS boolean LANGUAGE sql IMMUTABLE
  AS $$ SELECT $1 <> $2::citext $$;
CREATE OPERATOR = (LEFTARG = citext, RIGHTARG = text, FUNCTION = nveq, NEGATOR = <>);
CREATE OPERATOR <> (LEFTARG = citext, RIGHTARG = text, FUNCTION = nvne, NEGATOR = =);
CREATE FUNCTION nveq(text, citext) RETURNS boolean LANGUAGE sql IMMUTABLE
  AS $$ SELECT $1::citext = $2 $$;
CREATE FUNCTION nvne(text, citext) RETURNS boolean LANGUAGE sql IMMUTABLE
  AS $$ SELECT $1::citext <> $2 $$;
CREATE OPERATOR = (LEFTARG = text, RIGHTARG = citext, FUNCTION = nveq, NEGATOR = <>);
CREATE OPERATOR <> (LEFTARG = text, RIGHTARG = citext, FUNCTION = nvne, NEGATOR = =);

-- T-SQL functions.
CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE
  AS $$ SELECT COALESCE($1, $2) $$;
-- LEN leaves out trailing blanks.
CREATE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE
  AS $$ SELECT length(rtrim($1)) $$;
-- CHARINDEX(find, in[, start]) is 1-based, 0 when absent, without case.
CREATE FUNCTION charindex(text, text) RETURNS integer LANGUAGE sql IMMUTABLE
  AS $$ SELECT strpos(lower($2), lower($1)) $$;
CREATE FUNCTION charindex(text, text, integer) RETURNS integer LANGUAGE sql IMMUTABLE
  AS $$ SELECT CASE WHEN strpos(lower(substr($2, greatest($3, 1))), lower($1)) = 0 THEN 0
                    ELSE strpos(lower(substr($2, greatest($3, 1))), lower($1)) + greatest($3, 1) - 1 END $$;
CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE
  AS $$ SELECT statement_timestamp()::timestamp $$;
CREATE FUNCTION newid() RETURNS uuid LANGUAGE sql VOLATILE
  AS $$ SELECT gen_random_uuid() $$;
-- The identity made by the last INSERT of this connection; NULL when it made none, as on SQL Server.
CREATE FUNCTION scope_identity() RETURNS bigint LANGUAGE plpgsql VOLATILE
  AS $$ BEGIN RETURN lastval(); EXCEPTION WHEN object_not_in_prerequisite_state THEN RETURN NULL; END $$;
-- CONVERT(int, x) is rewritten to cvt_int(x): like SQL Server, an empty string gives 0.
CREATE FUNCTION cvt_int(text) RETURNS integer LANGUAGE sql IMMUTABLE
  AS $$ SELECT CASE WHEN btrim($1) = '' THEN 0 ELSE btrim($1)::integer END $$;
CREATE FUNCTION cvt_int(numeric) RETURNS integer LANGUAGE sql IMMUTABLE
  AS $$ SELECT trunc($1)::integer $$;
-- REPLACE(x, '', y) gives x back, as on SQL Server (citext's own replace would put y
-- between every character); otherwise citext's replace: every match, without case.
CREATE OR REPLACE FUNCTION replace(citext, citext, citext) RETURNS text LANGUAGE sql IMMUTABLE
  AS $$ SELECT CASE WHEN $2 = '' THEN $1::text ELSE regexp_replace($1::text, regexp_replace($2::text, '([^a-zA-Z_0-9])', E'\\\\\\1', 'g'), $3::text, 'gi') END $$;
