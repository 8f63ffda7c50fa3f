-- What every database of the stand-in shares (schema public, on every search path): T-SQL's +
-- on strings, which joins them.
drop operator if exists + (text, text);
create operator + (leftarg = text, rightarg = text, function = textcat);
