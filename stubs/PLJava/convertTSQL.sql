-- Stand-in for the PL/Java add-on of the database server, which can't be had here: the functions
-- that the program calls on PostgreSQL (convertTSQL, ixberenfieldname, setJavaProperty,
-- getDBUtilsConfigProperty, checkressources, checkressourcesExt), written in SQL and PL/pgSQL.
-- convertTSQL rewrites the T-SQL that the program sends into PostgreSQL; the T-SQL functions that
-- the statements keep calling (DATEADD, YEAR, LEN, ...) are provided as functions below.
-- Installed by clDBLayerPostgres.InstallPLJava.

-- Helper: the T-SQL type name in PostgreSQL.
CREATE OR REPLACE FUNCTION public.tsql_type(t text) RETURNS text LANGUAGE sql IMMUTABLE AS $f$
  SELECT CASE
    WHEN t ~* '^\s*n?(var)?char\s*\(\s*max\s*\)\s*$' OR t ~* '^\s*n?text\s*$' THEN 'TEXT'
    WHEN t ~* '^\s*n?varchar\s*$' THEN 'TEXT'
    WHEN t ~* '^\s*n(var)?char' THEN regexp_replace(t, '^\s*n', '', 'i')
    WHEN t ~* '^\s*(small)?datetime2?(\s*\(\s*\d+\s*\))?\s*$' THEN 'TIMESTAMP'
    WHEN t ~* '^\s*bit\s*$' THEN 'BOOLEAN'
    WHEN t ~* '^\s*tinyint\s*$' THEN 'SMALLINT'
    WHEN t ~* '^\s*(small)?money\s*$' THEN 'NUMERIC'
    WHEN t ~* '^\s*uniqueidentifier\s*$' THEN 'UUID'
    WHEN t ~* '^\s*float\s*$' THEN 'DOUBLE PRECISION'
    WHEN t ~* '^\s*(var)?binary' OR t ~* '^\s*image\s*$' THEN 'BYTEA'
    ELSE t END
$f$;

-- Helper: the end of the expression or sub-select that starts at position p of a masked statement:
-- the position of the closing bracket that leaves it, of a ';' or a ',' at its own level
-- (the comma only when stop_at_comma), or the length + 1.
CREATE OR REPLACE FUNCTION public.tsql_scan_end(s text, p integer, stop_at_comma boolean) RETURNS integer
LANGUAGE plpgsql IMMUTABLE AS $f$
DECLARE
  depth integer := 0;
  c text;
BEGIN
  FOR i IN p .. length(s) LOOP
    c := substr(s, i, 1);
    IF c = '(' THEN depth := depth + 1;
    ELSIF c = ')' THEN
      IF depth = 0 THEN RETURN i; END IF;
      depth := depth - 1;
    ELSIF depth = 0 AND (c = ';' OR (stop_at_comma AND c = ',')) THEN RETURN i;
    END IF;
  END LOOP;
  RETURN length(s) + 1;
END
$f$;

-- Helper: a T-SQL select list with "alias = expression" items, as PostgreSQL's "expression AS alias".
CREATE OR REPLACE FUNCTION public.tsql_select_aliases(s text) RETURNS text
LANGUAGE plpgsql IMMUTABLE AS $f$
DECLARE
  starts integer[] := '{}';
  p integer;
  q integer;
  e integer;
  depth integer;
  c text;
  items text[];
  item text;
  m text[];
  list text;
  pos integer := 1;
BEGIN
  LOOP
    p := regexp_instr(s, '\mSELECT\M', pos, 1, 1, 'i');
    EXIT WHEN p = 0;
    starts := starts || p;
    pos := p;
  END LOOP;
  FOR k IN REVERSE cardinality(starts) .. 1 LOOP
    q := starts[k];
    depth := 0;
    e := q;
    items := '{}';
    p := q;
    WHILE e <= length(s) LOOP
      c := substr(s, e, 1);
      IF c = '(' THEN depth := depth + 1;
      ELSIF c = ')' THEN
        EXIT WHEN depth = 0;
        depth := depth - 1;
      ELSIF depth = 0 AND (c = ';' OR (upper(c) IN ('F', 'I', 'W', 'U', 'O', 'G')
                                         AND substr(s, e, 6) ~* '^(FROM|INTO|WHERE|UNION|ORDER|GROUP)\M'
                                         AND substr(s, e - 1, 1) !~ '\w')) THEN
        EXIT;
      ELSIF depth = 0 AND c = ',' THEN
        items := items || substr(s, p, e - p);
        p := e + 1;
      END IF;
      e := e + 1;
    END LOOP;
    items := items || substr(s, p, e - p);
    list := '';
    FOR i IN 1 .. cardinality(items) LOOP
      item := items[i];
      m := regexp_match(item, '^(\s*)([A-Za-z_]\w*|"[^"]+")\s*=(?!=)\s*(.*?)(\s*)$', 's');
      IF m IS NOT NULL AND m[3] <> '' THEN
        item := m[1] || m[3] || ' AS ' || m[2] || m[4];
      END IF;
      list := list || CASE WHEN i > 1 THEN ',' ELSE '' END || item;
    END LOOP;
    s := left(s, q - 1) || list || substr(s, e);
  END LOOP;
  RETURN s;
END
$f$;

CREATE OR REPLACE FUNCTION public.converttsql(sql text) RETURNS text LANGUAGE plpgsql IMMUTABLE AS $f$
DECLARE
  s text := '';
  kept text[] := '{}';
  n integer := length(sql);
  i integer := 1;
  j integer;
  c text;
  word text;
  m text[];
  p integer;
  q integer;
  e integer;
  args text[];
  expr text;
  typ text;
  style text;
  fmt text;
  prev text;
  operand text := '(?:\x01\d+\x02|[\w.@]+(?:\([^()]*\))?|\([^()]*\))';
BEGIN
  IF sql IS NULL THEN RETURN NULL; END IF;
  -- 1. Literals and block comments are set aside (\x01<n>\x02), so that no rule below touches them;
  --    N'...' loses its N, [name] becomes name (or "name" where it isn't a plain identifier).
  WHILE i <= n LOOP
    c := substr(sql, i, 1);
    IF c = '''' THEN
      j := i + 1;
      LOOP
        IF j > n THEN EXIT; END IF;
        IF substr(sql, j, 1) = '''' THEN
          IF substr(sql, j + 1, 1) = '''' THEN j := j + 2; ELSE EXIT; END IF;
        ELSE j := j + 1; END IF;
      END LOOP;
      IF right(s, 1) IN ('N', 'n') AND substr(s, length(s) - 1, 1) !~ '[\w@#$]' THEN
        s := left(s, length(s) - 1);
      END IF;
      kept := kept || substr(sql, i, j - i + 1);
      s := s || chr(1) || cardinality(kept) || chr(2);
      i := j + 1;
    ELSIF c = '/' AND substr(sql, i + 1, 1) = '*' THEN
      j := strpos(substr(sql, i + 2), '*/');
      j := CASE WHEN j = 0 THEN n ELSE i + j + 2 END;
      kept := kept || substr(sql, i, j - i + 1);
      s := s || chr(1) || cardinality(kept) || chr(2);
      i := j + 1;
    ELSIF c = '-' AND substr(sql, i + 1, 1) = '-' THEN
      j := strpos(substr(sql, i), chr(10));
      j := CASE WHEN j = 0 THEN n ELSE i + j - 2 END;
      -- a line comment is dropped, so that what a rule below appends (" AS alias") stays outside it
      i := j + 1;
    ELSIF c = '[' THEN
      j := strpos(substr(sql, i), ']');
      IF j = 0 THEN s := s || c; i := i + 1; CONTINUE; END IF;
      word := substr(sql, i + 1, j - 2);
      s := s || CASE WHEN word ~ '^[A-Za-z_][\w$]*$' THEN word ELSE '"' || replace(word, '"', '""') || '"' END;
      i := i + j;
    ELSE
      s := s || c;
      i := i + 1;
    END IF;
  END LOOP;

  -- 2. DECLARE @name type = value: the value, cast to its type, takes the place of each @name.
  LOOP
    m := regexp_match(s, '\mDECLARE\s+@(\w+)\s+(?:AS\s+)?(\w+(?:\s*\([^()]*\))?)\s*=\s*', 'i');
    EXIT WHEN m IS NULL;
    p := strpos(s, (regexp_match(s, '\mDECLARE\s+@\w+\s+(?:AS\s+)?\w+(?:\s*\([^()]*\))?\s*=\s*', 'i'))[1]);
    q := p + length((regexp_match(s, '\mDECLARE\s+@\w+\s+(?:AS\s+)?\w+(?:\s*\([^()]*\))?\s*=\s*', 'i'))[1]);
    e := q;
    -- the value ends at the end of its line or at a ';'
    WHILE e <= length(s) AND substr(s, e, 1) NOT IN (chr(10), chr(13), ';') LOOP
      IF substr(s, e, 1) = '(' THEN e := tsql_scan_end(s, e + 1, false); END IF;
      e := e + 1;
    END LOOP;
    expr := 'CAST((' || btrim(substr(s, q, e - q)) || ') AS ' || tsql_type(m[2]) || ')';
    IF substr(s, e, 1) = ';' THEN e := e + 1; END IF;
    s := left(s, p - 1) || regexp_replace(substr(s, e), '@' || m[1] || '\M', replace(expr, '\', '\\'), 'gi');
  END LOOP;

  -- 3. Plain renames.
  s := regexp_replace(s, '\s*\mWITH\s*\(\s*NOLOCK\s*(,\s*\w+\s*)*\)', '', 'gi');
  s := regexp_replace(s, '\s*\(\s*NOLOCK\s*\)', '', 'gi');
  s := regexp_replace(s, '\s*\mOPTION\s*\(\s*RECOMPILE\s*\)', '', 'gi');
  s := regexp_replace(s, '(\m\w+\.)?\mdbo\.', '', 'gi');
  s := regexp_replace(s, '\s+\m(NON)?CLUSTERED\M', '', 'gi');
  s := regexp_replace(s, '\mISNULL\s*\(', 'COALESCE(', 'gi');
  s := regexp_replace(s, '\mGETDATE\s*\(\s*\)', 'LOCALTIMESTAMP', 'gi');
  s := regexp_replace(s, '\mLEN\s*\(', 'LENGTH(', 'gi');
  s := regexp_replace(s, '(?<!AS\s)(?<!AS)\mN?CHAR\s*\(\s*(\d+)\s*\)', 'chr(\1)', 'gi');
  s := regexp_replace(s, '\mNEWID\s*\(\s*\)', 'gen_random_uuid()', 'gi');
  s := regexp_replace(s, '(\mSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY\M)', 'lastval()', 'gi');
  s := regexp_replace(s, '\m(DATEADD|DATEDIFF|DATEPART|DATENAME)\s*\(\s*(\w+)\s*,', '\1(''\2'',', 'gi');
  s := regexp_replace(s, '\m0x([0-9A-Fa-f]*)\M', '''\\x\1''::bytea', 'g');
  s := regexp_replace(s, '(\mId\)?\s+FROM\s+)@(\w+)', '\1unnest(@\2) AS \2(Id)', 'gi');
  FOR m IN SELECT regexp_matches(s, '\mAS\s+(n?varchar\s*\(\s*max\s*\)|n?text|datetime2?|smalldatetime|bit|tinyint|money|uniqueidentifier|float|nvarchar(?:\s*\(\s*\d+\s*\))?|nchar(?:\s*\(\s*\d+\s*\))?)(?=\s*\))', 'gi') LOOP
    s := replace(s, m[1] || ')', tsql_type(m[1]) || ')');
  END LOOP;

  -- 4. CONVERT(type, value[, style]) becomes CAST(value AS type), or to_char / to_timestamp with the
  --    format of the style.
  LOOP
    p := (regexp_instr(s, '\mCONVERT\s*\(', 1, 1, 0, 'i'));
    EXIT WHEN p = 0;
    q := strpos(substr(s, p), '(') + p;
    args := '{}';
    e := q;
    LOOP
      j := tsql_scan_end(s, e, true);
      args := args || btrim(substr(s, e, j - e));
      EXIT WHEN j > length(s) OR substr(s, j, 1) <> ',';
      e := j + 1;
    END LOOP;
    typ := tsql_type(args[1]);
    expr := args[2];
    style := CASE WHEN cardinality(args) > 2 THEN args[3] END;
    fmt := CASE style
      WHEN '104' THEN 'DD.MM.YYYY' WHEN '4' THEN 'DD.MM.YY' WHEN '103' THEN 'DD/MM/YYYY'
      WHEN '112' THEN 'YYYYMMDD' WHEN '23' THEN 'YYYY-MM-DD' WHEN '108' THEN 'HH24:MI:SS'
      WHEN '120' THEN 'YYYY-MM-DD HH24:MI:SS' WHEN '121' THEN 'YYYY-MM-DD HH24:MI:SS.MS'
      WHEN '126' THEN 'YYYY-MM-DD"T"HH24:MI:SS.MS' WHEN '127' THEN 'YYYY-MM-DD"T"HH24:MI:SS.MS'
      WHEN '102' THEN 'YYYY.MM.DD' WHEN '101' THEN 'MM/DD/YYYY' END;
    IF fmt IS NULL THEN
      expr := 'CAST(' || expr || ' AS ' || typ || ')';
    ELSIF typ ~* '(char|text)' THEN
      expr := 'to_char(' || expr || ', ''' || fmt || ''')';
    ELSE
      expr := 'CAST(to_timestamp(' || expr || ', ''' || fmt || ''') AS ' || typ || ')';
    END IF;
    s := left(s, p - 1) || expr || substr(s, j + 1);
  END LOOP;

  -- 5. SELECT [DISTINCT] TOP n: LIMIT n at the end of that select (its bracket or statement);
  --    UPDATE TOP (n) t SET ... [WHERE w]: the rows are chosen by a limited sub-select.
  LOOP
    m := regexp_match(s, '(\mSELECT\s+(?:DISTINCT\s+)?)TOP\s*(\(\s*[^()]+\s*\)|\d+|@\w+)\s*', 'i');
    EXIT WHEN m IS NULL;
    p := regexp_instr(s, '\mSELECT\s+(?:DISTINCT\s+)?TOP\s*(\(\s*[^()]+\s*\)|\d+|@\w+)\s*', 1, 1, 0, 'i');
    q := regexp_instr(s, '\mSELECT\s+(?:DISTINCT\s+)?TOP\s*(\(\s*[^()]+\s*\)|\d+|@\w+)\s*', 1, 1, 1, 'i');
    e := tsql_scan_end(s, q, false);
    s := left(s, p - 1) || m[1] || rtrim(substr(s, q, e - q)) || ' LIMIT ' || m[2]
         || CASE WHEN substr(s, e - 1, 1) ~ '\s' THEN substr(s, e - 1, 1) ELSE '' END || substr(s, e);
  END LOOP;
  m := regexp_match(s, '^(\s*)UPDATE\s+TOP\s*\(\s*([^()]+?)\s*\)\s+([\w."]+)(.*?)(\s+WHERE\s+(.*?))?(;?\s*)$', 'i');
  IF m IS NOT NULL THEN
    s := m[1] || 'UPDATE ' || m[3] || m[4] || ' WHERE ctid IN (SELECT ctid FROM ' || m[3]
         || COALESCE(' WHERE ' || m[6], '') || ' LIMIT ' || m[2] || ')' || m[7];
  END IF;

  -- 6. '+' between strings becomes '||': next to a literal, then along the chain it starts.
  LOOP
    prev := s;
    s := regexp_replace(s, '(\x01\d+\x02|\mchr\(\d+\))\s*\+', '\1 ||', 'g');
    s := regexp_replace(s, '\+\s*(\x01\d+\x02|\mchr\(\d+\))', '|| \1', 'g');
    s := regexp_replace(s, '(\|\|\s*' || operand || ')\s*\+', '\1 ||', 'g');
    s := regexp_replace(s, '\+\s*(' || operand || '\s*\|\|)', '|| \1', 'g');
    EXIT WHEN s = prev;
  END LOOP;

  -- "(column) != ''" (a field not empty) also holds for a date column in T-SQL: its text is compared.
  FOR m IN SELECT regexp_matches(s, '(\(\s*[\w."]+\s*\))(\s*!=\s*)\x01(\d+)\x02', 'g') LOOP
    IF kept[m[3]::int] = '''''' THEN
      s := replace(s, m[1] || m[2] || chr(1) || m[3] || chr(2), 'CAST(' || m[1] || ' AS text)' || m[2] || chr(1) || m[3] || chr(2));
    END IF;
  END LOOP;

  -- 7. alias = expression in select lists.
  s := tsql_select_aliases(s);

  -- 8. The literals and comments come back.
  FOR k IN REVERSE cardinality(kept) .. 1 LOOP
    s := replace(s, chr(1) || k || chr(2), kept[k]);
  END LOOP;
  RETURN s;
END
$f$;

-- The web database passes the user id as well; its names are those of the plain database.
CREATE OR REPLACE FUNCTION public.converttsql(sql text, uid text) RETURNS text LANGUAGE sql IMMUTABLE AS
  'SELECT public.converttsql(sql)';

-- The real column name of a web field name (t<table id><field>), from table_map where it exists.
CREATE OR REPLACE FUNCTION public.ixberenfieldname(name text) RETURNS text LANGUAGE plpgsql STABLE AS $f$
DECLARE
  real text;
BEGIN
  IF to_regclass('public.table_map') IS NULL THEN RETURN name; END IF;
  SELECT real_name INTO real FROM public.table_map WHERE lower(web_name) = lower(name);
  RETURN COALESCE(real, name);
END
$f$;

-- The settings that the add-on keeps for its own connection, per session.
CREATE OR REPLACE FUNCTION public.setjavaproperty(name text, value text) RETURNS text LANGUAGE sql AS
  'SELECT set_config(''pljava_stand_in.'' || replace(lower(name), ''.'', ''_''), value, false)';
CREATE OR REPLACE FUNCTION public.getdbutilsconfigproperty(name text) RETURNS text LANGUAGE sql STABLE AS
  'SELECT current_setting(''pljava_stand_in.mimevel_db_'' || lower(name), true)';
CREATE OR REPLACE FUNCTION public.checkressources() RETURNS boolean LANGUAGE sql STABLE AS
  'SELECT to_regprocedure(''public.converttsql(text)'') IS NOT NULL';
CREATE OR REPLACE FUNCTION public.checkressourcesext() RETURNS text LANGUAGE sql STABLE AS
  'SELECT ''convertTSQL: PL/pgSQL stand-in'' || CASE WHEN to_regclass(''public.table_map'') IS NULL THEN '''' ELSE '', table_map'' END';

-- T-SQL functions that converted statements keep calling.
CREATE OR REPLACE FUNCTION public.getdate() RETURNS timestamp with time zone STABLE LANGUAGE sql AS 'SELECT now()';
CREATE OR REPLACE FUNCTION public.year(d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT date_part(''year'', d)::integer';
CREATE OR REPLACE FUNCTION public.month(d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT date_part(''month'', d)::integer';
CREATE OR REPLACE FUNCTION public.day(d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT date_part(''day'', d)::integer';
CREATE OR REPLACE FUNCTION public.charindex(part text, whole text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT strpos(whole, part)';
CREATE OR REPLACE FUNCTION public.datefromparts(y integer, m integer, d integer) RETURNS date LANGUAGE sql IMMUTABLE AS 'SELECT make_date(y, m, d)';
CREATE OR REPLACE FUNCTION public.tsql_datepart_unit(part text) RETURNS text LANGUAGE sql IMMUTABLE AS $f$
  SELECT CASE lower(part)
    WHEN 'yy' THEN 'year' WHEN 'yyyy' THEN 'year' WHEN 'year' THEN 'year'
    WHEN 'qq' THEN 'quarter' WHEN 'q' THEN 'quarter' WHEN 'quarter' THEN 'quarter'
    WHEN 'mm' THEN 'month' WHEN 'm' THEN 'month' WHEN 'month' THEN 'month'
    WHEN 'wk' THEN 'week' WHEN 'ww' THEN 'week' WHEN 'week' THEN 'week'
    WHEN 'dd' THEN 'day' WHEN 'd' THEN 'day' WHEN 'day' THEN 'day' WHEN 'dy' THEN 'day' WHEN 'y' THEN 'day' WHEN 'dayofyear' THEN 'day'
    WHEN 'hh' THEN 'hour' WHEN 'hour' THEN 'hour'
    WHEN 'mi' THEN 'minute' WHEN 'n' THEN 'minute' WHEN 'minute' THEN 'minute'
    WHEN 'ss' THEN 'second' WHEN 's' THEN 'second' WHEN 'second' THEN 'second'
    ELSE lower(part) END
$f$;
CREATE OR REPLACE FUNCTION public.dateadd(part text, amount double precision, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $f$
  SELECT CASE tsql_datepart_unit(part)
    WHEN 'quarter' THEN d + make_interval(months => (amount * 3)::integer)
    WHEN 'week' THEN d + make_interval(days => (amount * 7)::integer)
    ELSE d + (amount || ' ' || tsql_datepart_unit(part))::interval END
$f$;
CREATE OR REPLACE FUNCTION public.datepart(part text, d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $f$
  SELECT CASE lower(part) WHEN 'dw' THEN date_part('dow', d)::integer + 1
                          WHEN 'weekday' THEN date_part('dow', d)::integer + 1
                          WHEN 'dy' THEN date_part('doy', d)::integer
                          WHEN 'dayofyear' THEN date_part('doy', d)::integer
                          ELSE date_part(tsql_datepart_unit(part), d)::integer END
$f$;
-- DATEDIFF counts the boundaries crossed between the two dates, as T-SQL does.
CREATE OR REPLACE FUNCTION public.datediff(part text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $f$
  SELECT CASE tsql_datepart_unit(part)
    WHEN 'year' THEN (date_part('year', b) - date_part('year', a))::integer
    WHEN 'quarter' THEN ((date_part('year', b) - date_part('year', a)) * 4 + date_part('quarter', b) - date_part('quarter', a))::integer
    WHEN 'month' THEN ((date_part('year', b) - date_part('year', a)) * 12 + date_part('month', b) - date_part('month', a))::integer
    WHEN 'week' THEN ((date_trunc('day', b)::date - date_part('dow', b)::integer) - (date_trunc('day', a)::date - date_part('dow', a)::integer)) / 7
    WHEN 'day' THEN (b::date - a::date)
    WHEN 'hour' THEN floor(extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600)::integer
    WHEN 'minute' THEN floor(extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::integer
    ELSE floor(extract(epoch FROM date_trunc('second', b) - date_trunc('second', a)))::integer END
$f$;

-- T-SQL joins strings with +, also between columns and function results that the rewriting above leaves alone.
CREATE OR REPLACE FUNCTION public.tsql_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 || $2';
DO $f$ BEGIN IF to_regoperator('public.+(text,text)') IS NULL THEN CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = public.tsql_concat); END IF; END $f$;
-- T-SQL compares and assigns bit columns with 1 and 0: boolean = integer, and integer into boolean.
CREATE OR REPLACE FUNCTION public.tsql_bool_eq_int(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE OR REPLACE FUNCTION public.tsql_int_eq_bool(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT ($1 <> 0) = $2';
CREATE OR REPLACE FUNCTION public.tsql_bool_ne_int(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> ($2 <> 0)';
CREATE OR REPLACE FUNCTION public.tsql_int_ne_bool(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT ($1 <> 0) <> $2';
DO $f$
BEGIN
  IF to_regoperator('public.=(boolean,integer)') IS NULL THEN
    CREATE OPERATOR public.= (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = public.tsql_bool_eq_int, COMMUTATOR = OPERATOR(public.=));
    CREATE OPERATOR public.= (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = public.tsql_int_eq_bool, COMMUTATOR = OPERATOR(public.=));
    CREATE OPERATOR public.<> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = public.tsql_bool_ne_int, COMMUTATOR = OPERATOR(public.<>));
    CREATE OPERATOR public.<> (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = public.tsql_int_ne_bool, COMMUTATOR = OPERATOR(public.<>));
  END IF;
  UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;
END
$f$;
-- T-SQL compares an integer with a string column by converting the string to integer.
CREATE OR REPLACE FUNCTION public.tsql_int_eq_text(integer, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = $2::integer';
CREATE OR REPLACE FUNCTION public.tsql_text_eq_int(text, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer = $2';
DO $f$
BEGIN
  IF to_regoperator('public.=(integer,text)') IS NULL THEN
    CREATE OPERATOR public.= (LEFTARG = integer, RIGHTARG = text, FUNCTION = public.tsql_int_eq_text, COMMUTATOR = OPERATOR(public.=));
    CREATE OPERATOR public.= (LEFTARG = text, RIGHTARG = integer, FUNCTION = public.tsql_text_eq_int, COMMUTATOR = OPERATOR(public.=));
  END IF;
END
$f$;
