-- Stands in for SQL Server's side of the system's database (the childcare-management system's
-- CorporateV10 database): the infrastructure the SQL Server stand-in (stubs/sqlserver) relies on.
-- Applied first to a fresh PostgreSQL 15 database; the other sql/NN_*.sql files follow in name order.
--
-- ============================ HOW TO WRITE A STORED PROCEDURE ============================
-- * Procedure Foo_Bar is the PostgreSQL function foo_bar in schema public: create it with an
--   unquoted (lower-case) name. The listener matches the name case-insensitively.
-- * Parameter @SchoolID arrives as argument schoolid (the name without @, case-insensitive) in
--   named notation (schoolid => value), so the order does not matter. Declare every parameter
--   the callers send (an unknown one is an error, as on SQL Server; a missing one without a
--   DEFAULT is error 201). Each value is cast to the declared argument type, so declare what the
--   procedure means: integer, bigint, numeric, boolean, text, timestamp, date, bytea,
--   double precision. NULL arrives as NULL.
--   In a function body refer to a parameter as funcname.param (or $1) where a column has the
--   same name; IN parameters may not share a name with RETURNS TABLE columns.
-- * The return type decides what the caller gets:
--     RETURNS TABLE (...) / RETURNS SETOF ...  one result set (ExecuteDataTable, ExecuteReader).
--     RETURNS SETOF refcursor                  one result set per cursor, in the order returned
--                                              (ExecuteDataSet with several tables, NextResult):
--                                              OPEN c1 FOR SELECT ...; RETURN NEXT c1; ...
--     RETURNS integer   (not SETOF)  WRITER:   the value is the affected-row count; it is sent as
--                                              the DONE row count, so ExecuteNonQuery returns it.
--                                              Return 0 when nothing matched (callers compare with 0).
--                                              Pattern: WITH u AS (UPDATE ... RETURNING 1)
--                                                       SELECT count(*)::int FROM u;
--     RETURNS void                             nothing (ExecuteNonQuery returns -1).
--     any other scalar type (timestamp, text, numeric, boolean, ...)  a one-row, one-column result set.
--   A scalar such as a new identity for ExecuteScalar/ExecuteScalarInt is a one-row, one-column
--   result set: RETURNS TABLE (id integer) ... INSERT ... RETURNING id.  (Not "RETURNS integer":
--   that is a row count.)
-- * Column types as SQL Server sends them: integer->int, bigint->bigint, numeric->decimal,
--   boolean->bit, text/varchar->nvarchar(max), timestamp/date->datetime, bytea->varbinary(max),
--   double precision->float, smallint->int. Callers often DirectCast: count(*) and sum(integer)
--   are bigint in PostgreSQL, so cast them (::integer) where the caller wants an Integer; use
--   numeric where it wants a Decimal, boolean where it wants a Boolean.
-- * Column names come back lower-case (unless quoted); the callers' DataRow("Name") and
--   GetOrdinal look-ups are case-insensitive. Give the columns the names the callers read.
-- * Errors: RAISE EXCEPTION 'text' reaches the caller as a SqlException with that message.
--   Calling a function that does not exist gives error 2812 "Could not find stored procedure '<name>'."
-- * Each SqlClient connection is one PostgreSQL connection: BeginTransaction / Commit / Rollback
--   are BEGIN / COMMIT / ROLLBACK there. Inside a transaction each call runs under a savepoint,
--   so a failed call does not doom the transaction.
-- * Prefer LANGUAGE sql; compute from the tables and parameters (no canned answers).
-- * Tables are named plainly (regions, schools, persons, users, options_default, ...); a later
--   file may ALTER TABLE ... ADD COLUMN what its procedures need.
-- * Raw SQL text (not a procedure) runs as given, after the listener rewrites only what
--   PostgreSQL lacks: INSERT without INTO, the keyword default as an argument of
--   fn_listextendedproperty, count(...) made integer, a dbo. prefix.
-- ==========================================================================================

-- Case-insensitive text, as SQL Server's default collation compares names.
CREATE EXTENSION IF NOT EXISTS citext;

-- Database-level extended properties (SQL Server: sp_addextendedproperty on the database).
-- VER is the database version the program reads (raw SQL R1) to choose between the time-card
-- procedures (> 11.2.6116 chooses PR_TimeCard_RoundedTimeByPersonIDSchoolID_FLSA).
CREATE TABLE database_properties (
    name  text PRIMARY KEY,
    value text NOT NULL
);
INSERT INTO database_properties (name, value) VALUES ('VER', '11.2.6200');

-- fn_listextendedproperty(name, level0 type, level0 name, level1 type, level1 name, level2 type,
-- level2 name): only database-level properties (all levels NULL) are kept here.
CREATE FUNCTION fn_listextendedproperty(property_name text,
                                        level0_object_type text, level0_object_name text,
                                        level1_object_type text, level1_object_name text,
                                        level2_object_type text, level2_object_name text)
RETURNS TABLE (objtype text, objname text, name text, value text)
LANGUAGE sql STABLE AS $$
    SELECT NULL::text, NULL::text, p.name, p.value
    FROM database_properties p
    WHERE fn_listextendedproperty.level0_object_type IS NULL
      AND (fn_listextendedproperty.property_name IS NULL
           OR lower(p.name) = lower(fn_listextendedproperty.property_name))
    ORDER BY p.name
$$;

-- sysobjects: the database's own tables (xtype 'U'), views ('V') and functions (stored
-- procedures, 'P'), with case-insensitive names.
CREATE VIEW sysobjects AS
    SELECT c.relname::citext AS name,
           c.oid::integer AS id,
           (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::citext AS xtype,
           (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::citext AS type
    FROM pg_class c
    JOIN pg_namespace n ON n.oid = c.relnamespace
    WHERE n.nspname = 'public' AND c.relkind IN ('r', 'p', 'v')
    UNION ALL
    SELECT p.proname::citext, p.oid::integer, 'P'::citext, 'P'::citext
    FROM pg_proc p
    JOIN pg_namespace n ON n.oid = p.pronamespace
    WHERE n.nspname = 'public' AND p.prokind = 'f'
      AND NOT EXISTS (SELECT 1 FROM pg_depend d WHERE d.classid = 'pg_proc'::regclass
                      AND d.objid = p.oid AND d.deptype = 'e');
