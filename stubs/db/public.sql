-- What every database of the stand-in shares (schema public, on every search path): T-SQL's +
-- on strings, which joins them.
drop operator if exists + (text, text);
create operator + (leftarg = text, rightarg = text, function = textcat);

-- T-SQL turns a string into a date where one is wanted: stored in a datetime column, or compared with one.
drop cast if exists (varchar as timestamp);
create cast (varchar as timestamp) with inout as implicit;
