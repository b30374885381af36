-- SQL Server stand-in: T-SQL built-ins, implicit conversions and catalog views for PostgreSQL 15 (schema public).
-- Run once when the stand-in creates its database; the engine's translator relies on every object here.

-- the procedures and their parameters (kept by the engine, read by the catalog views)
create table if not exists public.ts_routines (id serial primary key, schema_name text not null, name text not null, kind text not null, source text not null);
create table if not exists public.ts_params (routine_id int not null, ordinal int not null, name text not null, type text);

-- the library's collation (Chinese_PRC_CI_AS): text columns compare ignoring case (and width). PostgreSQL matches no
-- patterns (LIKE, regular expressions, strpos, replace) under it, so such calls here take collation "default".
create collation if not exists public.ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false);

-- lenient text -> number / datetime, as SQL Server converts '' and quoted numbers
create or replace function public.ts_num(text) returns numeric language sql immutable as $$
  select case when $1 is null then null
              when btrim($1) = '' then 0
              when btrim($1) collate "default" ~ '^[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?$' then numeric_in(textout(btrim($1)), 0, -1) end $$;
create or replace function public.ts_date(text) returns timestamp language sql stable as $$
  select case when $1 is null then null when btrim($1) = '' then timestamp '1900-01-01' else timestamp_in(textout($1), 0, -1) end $$;

-- getdate: a whole number of 10 ms, a time datetime holds exactly (3/300 s), so it comes back unchanged from a client
create or replace function public.getdate() returns timestamp language sql volatile as $$
  select (date_trunc('second', t) + round(extract(microseconds from t)::numeric % 1000000 / 10000) * interval '10 milliseconds')::timestamp(3)
  from (select clock_timestamp()::timestamp as t) s $$;

-- isnull: the result takes the first argument's type, the second is converted to it
create or replace function public.isnull(text, text) returns text language sql immutable as $$ select coalesce($1, $2) $$;
create or replace function public.isnull(integer, integer) returns integer language sql immutable as $$ select coalesce($1, $2) $$;
create or replace function public.isnull(bigint, bigint) returns bigint language sql immutable as $$ select coalesce($1, $2) $$;
create or replace function public.isnull(numeric, numeric) returns numeric language sql immutable as $$ select coalesce($1, $2) $$;
create or replace function public.isnull(double precision, double precision) returns double precision language sql immutable as $$ select coalesce($1, $2) $$;
create or replace function public.isnull(timestamp, timestamp) returns timestamp language sql immutable as $$ select coalesce($1, $2) $$;
create or replace function public.isnull(bytea, bytea) returns bytea language sql immutable as $$ select coalesce($1, $2) $$;
create or replace function public.isnull(smallint, text) returns smallint language sql immutable as $$ select coalesce($1, public.ts_num($2)::smallint) $$;
create or replace function public.isnull(integer, text) returns integer language sql immutable as $$ select coalesce($1, public.ts_num($2)::integer) $$;
create or replace function public.isnull(numeric, text) returns numeric language sql immutable as $$ select coalesce($1, public.ts_num($2)) $$;
create or replace function public.isnull(double precision, text) returns double precision language sql immutable as $$ select coalesce($1, public.ts_num($2)::double precision) $$;
create or replace function public.isnull(timestamp, text) returns timestamp language sql stable as $$ select coalesce($1, public.ts_date($2)) $$;
create or replace function public.isnull(text, numeric) returns text language sql immutable as $$ select coalesce($1, $2::text) $$;

-- string functions
create or replace function public.len(text) returns integer language sql immutable as $$ select length(rtrim($1)) $$;
create or replace function public.len(numeric) returns integer language sql immutable as $$ select length($1::text) $$;
create or replace function public.datalength(text) returns integer language sql immutable as $$ select octet_length($1) $$;
create or replace function public.datalength(bytea) returns integer language sql immutable as $$ select octet_length($1) $$;
create or replace function public.isnumeric(text) returns integer language sql immutable as $$
  select case when $1 collate "default" ~ '^\s*[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?\s*$' then 1 else 0 end $$;
create or replace function public.isnumeric(numeric) returns integer language sql immutable as $$ select case when $1 is null then 0 else 1 end $$;
-- charindex and replace find their text ignoring case, as under the CI collation
create or replace function public.charindex(text, text) returns integer language sql immutable as $$
  select strpos(lower($2 collate "default"), lower($1 collate "default")) $$;
create or replace function public.charindex(text, text, integer) returns integer language sql immutable as $$
  select case when public.charindex($1, substr($2, greatest($3, 1))) = 0 then 0 else public.charindex($1, substr($2, greatest($3, 1))) + greatest($3, 1) - 1 end $$;
create or replace function public.ts_replace(text, text, text) returns text language sql immutable as $$
  select case when lower($2 collate "default") = upper($2 collate "default") then replace($1 collate "default", $2 collate "default", $3 collate "default")
    else regexp_replace($1 collate "default", regexp_replace($2 collate "default", '([^[:alnum:]_])', '\\\1', 'g'), replace($3 collate "default", '\', '\\'), 'gi') end $$;
create or replace function public.space(integer) returns text language sql immutable as $$ select repeat(' ', $1) $$;
create or replace function public.round(double precision, integer) returns double precision language sql immutable as $$ select round($1::numeric, $2)::double precision $$;

-- dates: date-part names as strings (the translator quotes the bare word); datediff counts boundaries crossed
create or replace function public.datediff(text, timestamp, timestamp) returns integer language sql immutable as $$
  select case lower($1)
    when 'year' then (extract(year from $3) - extract(year from $2))::int
    when 'quarter' then ((extract(year from $3) * 4 + extract(quarter from $3)) - (extract(year from $2) * 4 + extract(quarter from $2)))::int
    when 'month' then ((extract(year from $3) * 12 + extract(month from $3)) - (extract(year from $2) * 12 + extract(month from $2)))::int
    when 'day' then ($3::date - $2::date)
    when 'dayofyear' then ($3::date - $2::date)
    when 'weekday' then ($3::date - $2::date)
    when 'week' then ((date_trunc('week', $3 + interval '1 day')::date - date_trunc('week', $2 + interval '1 day')::date) / 7)
    when 'hour' then (extract(epoch from date_trunc('hour', $3) - date_trunc('hour', $2)) / 3600)::int
    when 'minute' then (extract(epoch from date_trunc('minute', $3) - date_trunc('minute', $2)) / 60)::int
    when 'second' then (extract(epoch from date_trunc('second', $3) - date_trunc('second', $2)))::int
    when 'millisecond' then (extract(epoch from $3 - $2) * 1000)::int end $$;
create or replace function public.datediff(text, text, text) returns integer language sql stable as $$
  select public.datediff($1, public.ts_date($2), public.ts_date($3)) $$;
create or replace function public.dateadd(text, numeric, timestamp) returns timestamp language sql immutable as $$
  select case lower($1)
    when 'year' then $3 + make_interval(years => trunc($2)::int)
    when 'quarter' then $3 + make_interval(months => 3 * trunc($2)::int)
    when 'month' then $3 + make_interval(months => trunc($2)::int)
    when 'week' then $3 + make_interval(weeks => trunc($2)::int)
    when 'day' then $3 + make_interval(days => trunc($2)::int)
    when 'dayofyear' then $3 + make_interval(days => trunc($2)::int)
    when 'weekday' then $3 + make_interval(days => trunc($2)::int)
    when 'hour' then $3 + trunc($2) * interval '1 hour'
    when 'minute' then $3 + trunc($2) * interval '1 minute'
    when 'second' then $3 + trunc($2) * interval '1 second'
    when 'millisecond' then $3 + trunc($2) * interval '1 millisecond' end $$;
create or replace function public.dateadd(text, numeric, text) returns timestamp language sql stable as $$
  select public.dateadd($1, $2, public.ts_date($3)) $$;
create or replace function public.datepart(text, timestamp) returns integer language sql immutable as $$
  select case lower($1)
    when 'year' then extract(year from $2)
    when 'quarter' then extract(quarter from $2)
    when 'month' then extract(month from $2)
    when 'dayofyear' then extract(doy from $2)
    when 'day' then extract(day from $2)
    when 'week' then extract(week from $2)
    when 'weekday' then extract(dow from $2) + 1
    when 'hour' then extract(hour from $2)
    when 'minute' then extract(minute from $2)
    when 'second' then floor(extract(second from $2))
    when 'millisecond' then floor(extract(milliseconds from $2)) - floor(extract(second from $2)) * 1000 end::int $$;
create or replace function public.datepart(text, text) returns integer language sql stable as $$ select public.datepart($1, public.ts_date($2)) $$;
create or replace function public.year(timestamp) returns integer language sql immutable as $$ select extract(year from $1)::int $$;
create or replace function public.month(timestamp) returns integer language sql immutable as $$ select extract(month from $1)::int $$;
create or replace function public.day(timestamp) returns integer language sql immutable as $$ select extract(day from $1)::int $$;

-- datetime +/- number of days; datetime - datetime converted to a number gives fractional days
create or replace function public.ts_add_days(timestamp, numeric) returns timestamp language sql immutable as $$ select $1 + $2 * interval '1 day' $$;
create or replace function public.ts_sub_days(timestamp, numeric) returns timestamp language sql immutable as $$ select $1 - $2 * interval '1 day' $$;
create operator public.+ (leftarg = timestamp, rightarg = numeric, function = public.ts_add_days);
create operator public.- (leftarg = timestamp, rightarg = numeric, function = public.ts_sub_days);
create or replace function public.ts_days(interval) returns double precision language sql immutable as $$ select extract(epoch from $1)::double precision / 86400 $$;
create or replace function public.ts_days_real(interval) returns real language sql immutable as $$ select (extract(epoch from $1)::double precision / 86400)::real $$;
create or replace function public.ts_days_num(interval) returns numeric language sql immutable as $$ select extract(epoch from $1) / 86400 $$;
create cast (interval as double precision) with function public.ts_days(interval);
create cast (interval as real) with function public.ts_days_real(interval);
create cast (interval as numeric) with function public.ts_days_num(interval);

-- string + string concatenates
create operator public.+ (leftarg = text, rightarg = text, function = pg_catalog.textcat);

-- varchar compared with a number: compared as numbers (SQL Server converts the varchar side)
create or replace function public.ts_tn_eq(text, numeric) returns boolean language sql immutable as $$ select public.ts_num($1) = $2 $$;
create or replace function public.ts_tn_ne(text, numeric) returns boolean language sql immutable as $$ select public.ts_num($1) <> $2 $$;
create or replace function public.ts_tn_lt(text, numeric) returns boolean language sql immutable as $$ select public.ts_num($1) < $2 $$;
create or replace function public.ts_tn_gt(text, numeric) returns boolean language sql immutable as $$ select public.ts_num($1) > $2 $$;
create or replace function public.ts_tn_le(text, numeric) returns boolean language sql immutable as $$ select public.ts_num($1) <= $2 $$;
create or replace function public.ts_tn_ge(text, numeric) returns boolean language sql immutable as $$ select public.ts_num($1) >= $2 $$;
create or replace function public.ts_nt_eq(numeric, text) returns boolean language sql immutable as $$ select $1 = public.ts_num($2) $$;
create or replace function public.ts_nt_ne(numeric, text) returns boolean language sql immutable as $$ select $1 <> public.ts_num($2) $$;
create or replace function public.ts_nt_lt(numeric, text) returns boolean language sql immutable as $$ select $1 < public.ts_num($2) $$;
create or replace function public.ts_nt_gt(numeric, text) returns boolean language sql immutable as $$ select $1 > public.ts_num($2) $$;
create or replace function public.ts_nt_le(numeric, text) returns boolean language sql immutable as $$ select $1 <= public.ts_num($2) $$;
create or replace function public.ts_nt_ge(numeric, text) returns boolean language sql immutable as $$ select $1 >= public.ts_num($2) $$;
create operator public.=  (leftarg = text, rightarg = numeric, function = public.ts_tn_eq, commutator = operator(public.=), negator = operator(public.<>));
create operator public.<> (leftarg = text, rightarg = numeric, function = public.ts_tn_ne, commutator = operator(public.<>), negator = operator(public.=));
create operator public.<  (leftarg = text, rightarg = numeric, function = public.ts_tn_lt, commutator = operator(public.>));
create operator public.>  (leftarg = text, rightarg = numeric, function = public.ts_tn_gt, commutator = operator(public.<));
create operator public.<= (leftarg = text, rightarg = numeric, function = public.ts_tn_le, commutator = operator(public.>=));
create operator public.>= (leftarg = text, rightarg = numeric, function = public.ts_tn_ge, commutator = operator(public.<=));
create operator public.=  (leftarg = numeric, rightarg = text, function = public.ts_nt_eq, commutator = operator(public.=), negator = operator(public.<>));
create operator public.<> (leftarg = numeric, rightarg = text, function = public.ts_nt_ne, commutator = operator(public.<>), negator = operator(public.=));
create operator public.<  (leftarg = numeric, rightarg = text, function = public.ts_nt_lt, commutator = operator(public.>));
create operator public.>  (leftarg = numeric, rightarg = text, function = public.ts_nt_gt, commutator = operator(public.<));
create operator public.<= (leftarg = numeric, rightarg = text, function = public.ts_nt_le, commutator = operator(public.>=));
create operator public.>= (leftarg = numeric, rightarg = text, function = public.ts_nt_ge, commutator = operator(public.<=));

-- ident_current('T' | 'db.dbo.T'): the table's last identity value, seen by every session (the sequence)
create or replace function public.ident_current(text) returns numeric language plpgsql volatile as $$
declare parts text[]; sch text; tbl text; seq text; v numeric; n int;
begin
  parts := string_to_array(replace(replace(replace($1, '[', ''), ']', ''), '"', ''), '.');
  n := array_length(parts, 1);
  tbl := lower(parts[n]);
  sch := case when n >= 3 then lower(parts[n - 2]) else current_schema() end;
  if sch = '制版管理系统' then sch := 'dbzhiban'; end if;
  select pg_get_serial_sequence(format('%I.%I', sch, tbl), a.attname) into seq
    from pg_attribute a where a.attrelid = to_regclass(format('%I.%I', sch, tbl)) and a.attidentity <> '' and a.attnum > 0 limit 1;
  if seq is null then return null; end if;
  execute 'select last_value from ' || seq into v;
  return v;
end $$;

-- sysobjects / syscolumns of one schema: tables (xtype u), views (v), procedures (p), functions (fn/if);
-- syscolumns lists a procedure's parameters in declared order, then table columns. Names are lower case.
create or replace function public.ts_catalog_views(sch text) returns void language plpgsql as $$
begin
  execute format($v$create or replace view %I.sysobjects as
    select c.oid::bigint as id, c.relname::text as name, (case c.relkind when 'v' then 'v' else 'u' end)::text as xtype,
           (case c.relkind when 'v' then 'v' else 'u' end)::text as type
      from pg_class c join pg_namespace n on n.oid = c.relnamespace
     where n.nspname = %L and c.relkind in ('r', 'p', 'v') and c.relname not in ('sysobjects', 'syscolumns')
    union all
    select -r.id::bigint, lower(r.name), lower(r.kind), lower(r.kind) from public.ts_routines r where r.schema_name = %L$v$, sch, sch, sch);
  execute format($v$create or replace view %I.syscolumns as
    select * from (select -p.routine_id::bigint as id, p.name, p.type, p.ordinal as colid
                     from public.ts_params p join public.ts_routines r on r.id = p.routine_id
                    where r.schema_name = %L order by p.routine_id, p.ordinal) q
    union all
    select a.attrelid::bigint, a.attname::text, format_type(a.atttypid, a.atttypmod), a.attnum::int
      from pg_attribute a join pg_class c on c.oid = a.attrelid join pg_namespace n on n.oid = c.relnamespace
     where n.nspname = %L and c.relkind in ('r', 'p', 'v') and a.attnum > 0 and not a.attisdropped$v$, sch, sch, sch);
end $$;

-- bit columns (smallint here) take 1 for any non-zero value written to them, in INSERT and UPDATE, as SQL Server stores it
create or replace function public.ts_bit01() returns trigger language plpgsql as $$
declare c text;
begin
  foreach c in array TG_ARGV loop
    if (to_jsonb(NEW) ->> c)::numeric not in (0, 1) then NEW := jsonb_populate_record(NEW, jsonb_build_object(c, 1)); end if;
  end loop;
  return NEW;
end $$;

create or replace function public.ts_bit_triggers(sch text) returns void language plpgsql as $$
declare r record;
begin
  for r in select c.oid::regclass as t, string_agg(quote_literal(a.attname), ', ') as cols
             from pg_class c join pg_namespace n on n.oid = c.relnamespace join pg_attribute a on a.attrelid = c.oid
            where n.nspname = sch and c.relkind = 'r' and a.attnum > 0 and not a.attisdropped and a.atttypid = 'int2'::regtype
            group by c.oid loop
    execute format('create trigger ts_bit01 before insert or update on %s for each row execute function public.ts_bit01(%s)', r.t, r.cols);
  end loop;
end $$;

-- text written into number / datetime columns (INSERT … SELECT, UPDATE … SET with text expressions): SQL Server converts
create or replace function public.ts_int(text) returns integer language sql immutable as $$ select trunc(public.ts_num($1))::integer $$;
create or replace function public.ts_smallint(text) returns smallint language sql immutable as $$ select trunc(public.ts_num($1))::smallint $$;
create or replace function public.ts_bigint(text) returns bigint language sql immutable as $$ select trunc(public.ts_num($1))::bigint $$;
create or replace function public.ts_float(text) returns double precision language sql immutable as $$ select public.ts_num($1)::double precision $$;
create or replace function public.ts_real(text) returns real language sql immutable as $$ select public.ts_num($1)::real $$;
create cast (text as numeric) with function public.ts_num(text) as assignment;
create cast (text as integer) with function public.ts_int(text) as assignment;
create cast (text as smallint) with function public.ts_smallint(text) as assignment;
create cast (text as bigint) with function public.ts_bigint(text) as assignment;
create cast (text as double precision) with function public.ts_float(text) as assignment;
create cast (text as real) with function public.ts_real(text) as assignment;
create cast (text as timestamp) with function public.ts_date(text) as assignment;
create cast (varchar as numeric) with function public.ts_num(text) as assignment;
create cast (varchar as integer) with function public.ts_int(text) as assignment;
create cast (varchar as smallint) with function public.ts_smallint(text) as assignment;
create cast (varchar as bigint) with function public.ts_bigint(text) as assignment;
create cast (varchar as double precision) with function public.ts_float(text) as assignment;
create cast (varchar as real) with function public.ts_real(text) as assignment;
create cast (varchar as timestamp) with function public.ts_date(text) as assignment;
