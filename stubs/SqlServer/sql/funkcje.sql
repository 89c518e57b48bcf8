-- Stand-in for the SQL Server built-ins the program uses, loaded into every database.
CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT localtimestamp';
CREATE FUNCTION jk_minus(timestamp, int) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1 - $2 * interval ''1 day''';
CREATE OPERATOR - (LEFTARG = timestamp, RIGHTARG = int, FUNCTION = jk_minus);
CREATE FUNCTION jk_plus(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = jk_plus);
CREATE FUNCTION format(timestamp, text) RETURNS text LANGUAGE sql IMMUTABLE AS
 'SELECT to_char($1, replace(replace(replace(replace(replace(replace($2, ''mm'', ''MI''), ''HH'', ''HH24''), ''yyyy'', ''YYYY''), ''dd'', ''DD''), ''ss'', ''SS''), ''yy'', ''YY''))';
CREATE FUNCTION format(date, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT format($1::timestamp, $2)';
CREATE FUNCTION object_id(text) RETURNS int LANGUAGE sql STABLE AS
 'SELECT to_regclass(regexp_replace(lower(translate($1, ''[]'', '''')), ''^[^.]*\.([^.]*\.[^.]*)$'', ''\1''))::oid::int';
CREATE FUNCTION col_length(text, text) RETURNS int LANGUAGE sql STABLE AS
 'SELECT CASE WHEN attlen > 0 THEN attlen WHEN atttypmod < 0 THEN -1 WHEN atttypid = 1700 THEN 9 ELSE (atttypmod - 4) * 2 END
  FROM pg_attribute WHERE attrelid = object_id($1) AND attname = lower($2) AND NOT attisdropped';
CREATE FUNCTION scope_identity() RETURNS bigint LANGUAGE sql AS 'SELECT lastval()';
