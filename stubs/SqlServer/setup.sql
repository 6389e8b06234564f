-- What the T-SQL of DebitosCliente needs from PostgreSQL, loaded before the schema.
CREATE DOMAIN datetime AS timestamp(3);
CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible AS 'SELECT coalesce($1, $2)' LANGUAGE sql IMMUTABLE;
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
