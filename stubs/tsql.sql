-- Stand-in for Microsoft SQL Server: the T-SQL pieces that the program's queries use, on PostgreSQL.
-- isnull(a, b): b where a is NULL.
create or replace function isnull(a anycompatible, b anycompatible) returns anycompatible
  language sql immutable as 'select coalesce(a, b)';
-- len(s): the length without trailing spaces.
create or replace function len(s text) returns int
  language sql immutable as 'select length(rtrim(s))';
-- text + text: concatenation.
drop operator if exists + (text, text);
create operator + (leftarg = text, rightarg = text, function = textcat);
