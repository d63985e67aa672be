' Stands in for SQL Server: the PostgreSQL functions and operators that give the translated
' T-SQL its SQL Server meaning (schema tsql, recreated with the schema).
Namespace SqlServerStandIn

    Public Module Prelude
        ''' <summary>
        ''' DATEDIFF and DATEADD units not matched in these CASE lists, such as wk in DATEDIFF or qq
        ''' and ms in either, fall to the ELSE branch and count whole days, unlike SQL Server, which
        ''' counts weeks, quarters or milliseconds; getdate here keeps whole milliseconds, while SQL
        ''' Server's datetime keeps time in steps of about 3 ms.
        ''' </summary>
        Public Const Sql As String = "
CREATE EXTENSION IF NOT EXISTS citext WITH SCHEMA public;
-- bit columns are boolean; SQL Server stores 0 and 1 into them
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;

CREATE FUNCTION tsql.getdate() RETURNS timestamp LANGUAGE sql VOLATILE
    AS $$ SELECT date_trunc('milliseconds', clock_timestamp())::timestamp $$;
CREATE FUNCTION tsql.year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(year FROM $1)::integer $$;
CREATE FUNCTION tsql.month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(month FROM $1)::integer $$;
CREATE FUNCTION tsql.day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(day FROM $1)::integer $$;
CREATE FUNCTION tsql.len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim($1)) $$;
CREATE FUNCTION tsql.object_id(text) RETURNS integer LANGUAGE sql STABLE
    AS $$ SELECT to_regclass(lower(replace(replace($1, '[', ''), ']', '')))::oid::bigint::integer $$;

-- DATEDIFF counts the unit boundaries crossed between a and b
CREATE FUNCTION tsql.datediff(unit text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE lower(unit)
        WHEN 'yy' THEN extract(year FROM b)::int - extract(year FROM a)::int
        WHEN 'yyyy' THEN extract(year FROM b)::int - extract(year FROM a)::int
        WHEN 'year' THEN extract(year FROM b)::int - extract(year FROM a)::int
        WHEN 'mm' THEN (extract(year FROM b)::int - extract(year FROM a)::int) * 12 + extract(month FROM b)::int - extract(month FROM a)::int
        WHEN 'm' THEN (extract(year FROM b)::int - extract(year FROM a)::int) * 12 + extract(month FROM b)::int - extract(month FROM a)::int
        WHEN 'month' THEN (extract(year FROM b)::int - extract(year FROM a)::int) * 12 + extract(month FROM b)::int - extract(month FROM a)::int
        WHEN 'hh' THEN (extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600)::int
        WHEN 'hour' THEN (extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600)::int
        WHEN 'mi' THEN (extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::int
        WHEN 'n' THEN (extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::int
        WHEN 'minute' THEN (extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::int
        WHEN 'ss' THEN extract(epoch FROM date_trunc('second', b) - date_trunc('second', a))::int
        WHEN 's' THEN extract(epoch FROM date_trunc('second', b) - date_trunc('second', a))::int
        WHEN 'second' THEN extract(epoch FROM date_trunc('second', b) - date_trunc('second', a))::int
        ELSE b::date - a::date END $$;

CREATE FUNCTION tsql.dateadd(unit text, n integer, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
    SELECT d + n * CASE lower(unit)
        WHEN 'yy' THEN interval '1 year' WHEN 'yyyy' THEN interval '1 year' WHEN 'year' THEN interval '1 year'
        WHEN 'mm' THEN interval '1 month' WHEN 'm' THEN interval '1 month' WHEN 'month' THEN interval '1 month'
        WHEN 'wk' THEN interval '7 days' WHEN 'week' THEN interval '7 days'
        WHEN 'hh' THEN interval '1 hour' WHEN 'hour' THEN interval '1 hour'
        WHEN 'mi' THEN interval '1 minute' WHEN 'n' THEN interval '1 minute' WHEN 'minute' THEN interval '1 minute'
        WHEN 'ss' THEN interval '1 second' WHEN 's' THEN interval '1 second' WHEN 'second' THEN interval '1 second'
        ELSE interval '1 day' END $$;

-- '+' joins strings
CREATE FUNCTION tsql.concat_text(text, text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$ SELECT $1 || $2 $$;
CREATE FUNCTION tsql.concat_citext(citext, citext) RETURNS citext LANGUAGE sql IMMUTABLE STRICT AS $$ SELECT ($1::text || $2::text)::citext $$;
CREATE OPERATOR tsql.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql.concat_text);
CREATE OPERATOR tsql.+ (LEFTARG = citext, RIGHTARG = citext, FUNCTION = tsql.concat_citext);

-- datetime + n and datetime - n count days
CREATE FUNCTION tsql.ts_plus_days(timestamp, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 + $2 * interval '1 day' $$;
CREATE FUNCTION tsql.ts_minus_days(timestamp, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 - $2 * interval '1 day' $$;
CREATE OPERATOR tsql.+ (LEFTARG = timestamp, RIGHTARG = integer, FUNCTION = tsql.ts_plus_days);
CREATE OPERATOR tsql.- (LEFTARG = timestamp, RIGHTARG = integer, FUNCTION = tsql.ts_minus_days);

-- a bit column compared with 0 or 1
CREATE FUNCTION tsql.bool_eq_int(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $1 = ($2 <> 0) $$;
CREATE FUNCTION tsql.bool_ne_int(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $1 <> ($2 <> 0) $$;
CREATE FUNCTION tsql.int_eq_bool(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT ($1 <> 0) = $2 $$;
CREATE FUNCTION tsql.int_ne_bool(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT ($1 <> 0) <> $2 $$;
CREATE OPERATOR tsql.= (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql.bool_eq_int);
CREATE OPERATOR tsql.<> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql.bool_ne_int);
CREATE OPERATOR tsql.= (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = tsql.int_eq_bool);
CREATE OPERATOR tsql.<> (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = tsql.int_ne_bool);
"
    End Module

End Namespace
