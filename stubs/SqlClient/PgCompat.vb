' Stand-in for the parts of SQL Server's catalog and built-in functions that the server code uses (part of the
' SqlClient stand-in, written from its callers in src/): schema "tsql" in the PostgreSQL database with T-SQL
' functions, string "+", citext/int comparison, sysobjects-style catalog views and sp_rename. Created once per
' database, on the first connection, under an advisory lock.
Imports System.Collections.Generic
Imports Npgsql

Namespace Global.System.Data.SqlClient

    ''' <summary>
    ''' Creates, once per connection string within this process, a PostgreSQL schema of T-SQL-style
    ''' operators, functions, catalog views and a rename procedure. Ensure first checks an
    ''' in-process set of connection strings, then takes a database-wide advisory lock so that only
    ''' one caller at a time can run the script. The script runs in a single transaction, and only
    ''' when schema tsql is absent. Afterwards Npgsql reloads its types so that the connection knows
    ''' citext. The lock is released in Finally even when the script fails, and the connection
    ''' string is marked done only after success.
    ''' </summary>
    Friend Module PgCompat
        Private ReadOnly done As New HashSet(Of String)

        Friend Sub Ensure(pg As NpgsqlConnection)
            SyncLock done
                If done.Contains(pg.ConnectionString) Then Return
            End SyncLock
            Using c As New NpgsqlCommand("SELECT pg_advisory_lock(7353412)", pg)
                c.ExecuteNonQuery()
            End Using
            Try
                ' The schema is checked while the advisory lock is held, so a second caller that
                ' waited on the lock finds the schema already made and skips the script.
                Using c As New NpgsqlCommand("SELECT to_regnamespace('tsql') IS NULL", pg)
                    If CBool(c.ExecuteScalar()) Then
                        Using tx As NpgsqlTransaction = pg.BeginTransaction()
                            Using s As New NpgsqlCommand(CompatSql, pg, tx)
                                s.ExecuteNonQuery()
                            End Using
                            tx.Commit()
                        End Using
                        pg.ReloadTypes()
                    End If
                End Using
            Finally
                Using u As New NpgsqlCommand("SELECT pg_advisory_unlock(7353412)", pg)
                    u.ExecuteNonQuery()
                End Using
            End Try
            SyncLock done
                done.Add(pg.ConnectionString)
            End SyncLock
        End Sub

        Private Const CompatSql As String = "
CREATE EXTENSION IF NOT EXISTS citext;
CREATE SCHEMA tsql;
DO $$ BEGIN EXECUTE format('CREATE SCHEMA IF NOT EXISTS %I', session_user); END $$;
CREATE FUNCTION tsql.textplus(text,text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
CREATE OPERATOR tsql.+ (LEFTARG=text, RIGHTARG=text, FUNCTION=tsql.textplus);
CREATE FUNCTION tsql.ciplus(citext,citext) RETURNS citext LANGUAGE sql IMMUTABLE AS 'SELECT ($1::text || $2::text)::citext';
CREATE OPERATOR tsql.+ (LEFTARG=citext, RIGHTARG=citext, FUNCTION=tsql.ciplus);
CREATE FUNCTION tsql.ci_eq_int(citext,int) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text = $2::text';
CREATE FUNCTION tsql.ci_ne_int(citext,int) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text <> $2::text';
CREATE OPERATOR tsql.= (LEFTARG=citext, RIGHTARG=int, FUNCTION=tsql.ci_eq_int, NEGATOR=OPERATOR(tsql.<>));
CREATE OPERATOR tsql.<> (LEFTARG=citext, RIGHTARG=int, FUNCTION=tsql.ci_ne_int, NEGATOR=OPERATOR(tsql.=));
CREATE FUNCTION tsql.num_like(numeric,text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text LIKE $2';
CREATE FUNCTION tsql.num_nlike(numeric,text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text NOT LIKE $2';
CREATE OPERATOR tsql.~~ (LEFTARG=numeric, RIGHTARG=text, FUNCTION=tsql.num_like);
CREATE OPERATOR tsql.!~~ (LEFTARG=numeric, RIGHTARG=text, FUNCTION=tsql.num_nlike);
CREATE FUNCTION tsql.flt_like(float8,text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text LIKE $2';
CREATE FUNCTION tsql.flt_nlike(float8,text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text NOT LIKE $2';
CREATE OPERATOR tsql.~~ (LEFTARG=float8, RIGHTARG=text, FUNCTION=tsql.flt_like);
CREATE OPERATOR tsql.!~~ (LEFTARG=float8, RIGHTARG=text, FUNCTION=tsql.flt_nlike);
CREATE FUNCTION tsql.getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT statement_timestamp()::timestamp';
CREATE FUNCTION tsql.len(text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE FUNCTION tsql.substring(citext,int,int) RETURNS citext LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.substring($1::text,$2,$3)::citext';
CREATE FUNCTION tsql.left(citext,int) RETURNS citext LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.left($1::text,$2)::citext';
CREATE FUNCTION tsql.object_id(p text) RETURNS int LANGUAGE sql STABLE AS $f$ SELECT COALESCE(
  (SELECT c.oid::int FROM pg_class c JOIN pg_namespace n ON n.oid=c.relnamespace
    WHERE lower(c.relname)=lower(split_part(p,'.',CASE WHEN strpos(p,'.')>0 THEN 2 ELSE 1 END))
      AND (strpos(p,'.')=0 OR lower(n.nspname)=lower(split_part(p,'.',1))) LIMIT 1),
  (SELECT f.oid::int FROM pg_proc f JOIN pg_namespace n ON n.oid=f.pronamespace
    WHERE lower(f.proname)=lower(split_part(p,'.',CASE WHEN strpos(p,'.')>0 THEN 2 ELSE 1 END))
      AND (strpos(p,'.')=0 OR lower(n.nspname)=lower(split_part(p,'.',1))) LIMIT 1)) $f$;
CREATE VIEW tsql.sysobjects AS
  SELECT c.oid::int id, c.relname::citext name, (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::char(2) type,
         (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::char(2) xtype, 0 parent_obj
    FROM pg_class c JOIN pg_namespace n ON n.oid=c.relnamespace
   WHERE c.relkind IN ('r','v','p') AND n.nspname NOT IN ('pg_catalog','information_schema','tsql')
  UNION ALL SELECT k.oid::int, k.conname::citext, (CASE k.contype WHEN 'f' THEN 'F' ELSE 'K' END)::char(2),
         (CASE k.contype WHEN 'p' THEN 'PK' WHEN 'u' THEN 'UQ' WHEN 'f' THEN 'F' ELSE 'C' END)::char(2), k.conrelid::int
    FROM pg_constraint k WHERE k.contype IN ('p','u','f','c') AND k.conrelid<>0
  UNION ALL SELECT d.oid::int, ('tsqldf__'||a.attname)::citext, 'D', 'D', d.adrelid::int
    FROM pg_attrdef d JOIN pg_attribute a ON a.attrelid=d.adrelid AND a.attnum=d.adnum;
CREATE VIEW tsql.syscolumns AS SELECT attrelid::int id, attnum::int colid, attname::citext name
  FROM pg_attribute WHERE attnum>0 AND NOT attisdropped;
CREATE VIEW tsql.sysindexes AS SELECT i.indrelid::int id, i.indexrelid::int indid, c.relname::citext name,
  (CASE WHEN i.indisunique THEN 2 ELSE 0 END + CASE WHEN i.indisprimary THEN 2048 ELSE 0 END) status
  FROM pg_index i JOIN pg_class c ON c.oid=i.indexrelid;
CREATE VIEW tsql.sysindexkeys AS SELECT i.indrelid::int id, i.indexrelid::int indid, k.a::int colid, k.o::int keyno
  FROM pg_index i, unnest(i.indkey) WITH ORDINALITY k(a,o);
CREATE VIEW tsql.sysconstraints AS SELECT k.oid::int constid, k.conrelid::int id, c.a::int colid
  FROM pg_constraint k, unnest(k.conkey) c(a) WHERE k.conrelid<>0
  UNION ALL SELECT oid::int, adrelid::int, adnum::int FROM pg_attrdef;
CREATE VIEW tsql.information_schema_tables AS SELECT table_catalog::citext table_catalog, table_schema::citext table_schema,
  table_name::citext table_name, (CASE table_type WHEN 'VIEW' THEN 'VIEW' ELSE 'BASE TABLE' END)::citext table_type
  FROM information_schema.tables WHERE table_schema NOT IN ('pg_catalog','information_schema','tsql');
CREATE PROCEDURE tsql.sp_rename(objname text, newname text, objtype text DEFAULT NULL) LANGUAGE plpgsql AS $p$
BEGIN objname := lower(replace(replace(objname,'[',''),']','')); newname := lower(replace(replace(newname,'[',''),']',''));
  IF upper(coalesce(objtype,''))='COLUMN' THEN
    EXECUTE format('ALTER TABLE %I RENAME COLUMN %I TO %I', split_part(objname,'.',1), split_part(objname,'.',2), newname);
  ELSE EXECUTE format('ALTER TABLE %I RENAME TO %I', objname, newname); END IF; END $p$;
"
    End Module
End Namespace
