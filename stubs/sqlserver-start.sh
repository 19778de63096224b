#!/bin/bash
# Stand-in for the SQL Server instance: starts PostgreSQL 15 on 127.0.0.1:54329 (data in .run/pg of the
# checkout), makes the login role and database "innovator", loads the compat SQL (through the SqlClient
# stand-in's first-connection setup, run by stubs/sqlcmd) and, while the database has no tables, db/*.sql in name order.
#   stubs/sqlserver-start.sh        start (does nothing when already running)
#   stubs/sqlserver-start.sh stop   stop by PID
set -e
REPO=$(cd "$(dirname "$0")/.." && pwd)
PGBIN=/usr/lib/postgresql/15/bin
PGDIR=$REPO/.run/pg
PGDATA=$PGDIR/data
PORT=${DB_PORT:-54329}
SQLCMD=$REPO/stubs/sqlcmd/bin/Release/net48/sqlcmd.exe

running_pid() {
  [ -f "$PGDATA/postmaster.pid" ] || return 1
  local pid; pid=$(head -1 "$PGDATA/postmaster.pid")
  kill -0 "$pid" 2>/dev/null && echo "$pid"
}

if [ "$1" = "stop" ]; then
  if pid=$(running_pid); then
    kill -INT "$pid"     # fast shutdown: open sessions are ended
    while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
    echo "PostgreSQL (pid $pid) stopped"
  fi
  exit 0
fi

if pid=$(running_pid); then echo "PostgreSQL already running (pid $pid)"; exit 0; fi

id postgres >/dev/null 2>&1 || useradd -r -m postgres
mkdir -p "$PGDIR"
chown postgres: "$PGDIR"
if [ ! -f "$PGDATA/PG_VERSION" ]; then
  su postgres -c "$PGBIN/initdb -D '$PGDATA' -U postgres -A trust -E UTF8 --locale=C.UTF-8" >"$PGDIR/initdb.log"
fi
su postgres -c "$PGBIN/pg_ctl -D '$PGDATA' -l '$PGDIR/pg.log' -o '-c listen_addresses=127.0.0.1 -p $PORT -k $PGDIR' -w start" >/dev/null

psql() { su postgres -c "/usr/bin/psql -h 127.0.0.1 -p $PORT -U postgres -v ON_ERROR_STOP=1 -qAt $*"; }
if [ -z "$(psql "-c \"SELECT 1 FROM pg_roles WHERE rolname='innovator'\"")" ]; then
  psql "-c \"CREATE ROLE innovator LOGIN PASSWORD 'innovator'\""
fi
if [ -z "$(psql "-c \"SELECT 1 FROM pg_database WHERE datname='innovator'\"")" ]; then
  psql "-c \"CREATE DATABASE innovator OWNER innovator\""
  psql "-c \"ALTER DATABASE innovator SET search_path = public, tsql\""
  psql "-d innovator -c \"CREATE EXTENSION IF NOT EXISTS citext\""
fi

dotnet build "$REPO/stubs/sqlcmd/sqlcmd.vbproj" -c Release -v q -nologo >/dev/null
run_sqlcmd() { mono "$SQLCMD" -S 127.0.0.1,$PORT -d innovator -U innovator -P innovator "$@"; }
run_sqlcmd -Q "SELECT 1" >/dev/null    # the first connection applies the compat SQL
# db/ is loaded into a database that has no tables yet
if [ -z "$(psql "-d innovator -c \"SELECT 1 FROM pg_tables WHERE schemaname='public' LIMIT 1\"")" ]; then
  for f in "$REPO"/db/*.sql; do
    [ -f "$f" ] || continue
    echo "loading $(basename "$f")"
    run_sqlcmd -i "$f" >/dev/null
  done
fi
echo "PostgreSQL running on 127.0.0.1:$PORT (pid $(running_pid))"
