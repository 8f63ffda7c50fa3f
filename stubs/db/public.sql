-- What every database of the stand-in shares (schema public, on every search path): T-SQL's +
-- on strings, which joins them.
drop operator if exists + (text, text);
create operator + (leftarg = text, rightarg = text, function = textcat);

-- T-SQL turns a string into a date where one is wanted: stored in a datetime column, or compared with one.
drop cast if exists (varchar as timestamp);
create cast (varchar as timestamp) with inout as implicit;

-- T-SQL reads an empty string as 1900-01-01 and takes an hour past noon with PM ('23:59:59 PM');
-- PostgreSQL refuses both.
create or replace function tsql_datetime(value text) returns timestamp language sql immutable as $$
    select case when trim(value) = '' then timestamp '1900-01-01'
        else cast(regexp_replace(value, '((1[3-9]|2[0-3]):[0-9:.]+)\s*PM\s*$', '\1', 'i') as timestamp) end $$;
