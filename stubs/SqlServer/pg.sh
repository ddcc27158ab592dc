#!/usr/bin/env bash
# Stand-in for SQL Server for local runs and tests (not part of the product).
# pg.sh start : private PostgreSQL 15 cluster on 127.0.0.1:5433 (created if missing, database
#               torvelin with citext, schema src/App_Data/torvelin.sql run when the database is new),
#               then the TDS stand-in on 127.0.0.1:${TDS_PORT:-1433} in the background.
# pg.sh stop  : stops both.
# pg.sh status: tells whether both run.
# Folders: .run/pg (cluster, owned by the postgres system user), .run/sqlserver.pid, .run/sqlserver.log.
set -euo pipefail

HERE="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
REPO="$(cd "$HERE/../.." && pwd)"
RUN="$REPO/.run"
PGDATA="$RUN/pg"
PGPORT="${PGPORT:-5433}"
TDS_PORT="${TDS_PORT:-1433}"
PGBIN=/usr/lib/postgresql/15/bin
SCHEMA="$REPO/src/App_Data/torvelin.sql"
PIDFILE="$RUN/sqlserver.pid"
LOG="$RUN/sqlserver.log"
DLL="$HERE/bin/SqlServer.dll"
export TORVELIN_PG="Host=127.0.0.1;Port=$PGPORT;Username=postgres;Database=torvelin"
export TDS_PORT

as_pg() {
  if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi
}

ensure_packages() {
  if [ ! -x "$PGBIN/initdb" ] || [ ! -f /usr/share/postgresql/15/extension/citext.control ]; then
    export DEBIAN_FRONTEND=noninteractive
    apt-get update -qq
    apt-get install -y -qq postgresql-15 postgresql-contrib >/dev/null
  fi
  if ! command -v dotnet >/dev/null; then echo "dotnet SDK missing" >&2; exit 1; fi
}

psql_pg() {
  PGOPTIONS="-c client_min_messages=warning" as_pg "$PGBIN/psql" -h 127.0.0.1 -p "$PGPORT" -U postgres -v ON_ERROR_STOP=1 -qAt "$@"
}

tds_up() {
  (exec 3<>"/dev/tcp/127.0.0.1/$TDS_PORT") 2>/dev/null
}

start() {
  ensure_packages
  mkdir -p "$RUN"
  if [ "$(id -u)" = 0 ] && ! runuser -u postgres -- test -x "$RUN"; then
    # the postgres system user cannot reach the work tree: keep the cluster in a folder it can reach
    PGDATA="/var/tmp/torvelin-pg-$(printf %s "$REPO" | md5sum | cut -c1-8)"
    echo "$PGDATA" >"$RUN/pgdata-path"
  fi
  mkdir -p "$PGDATA"
  if [ "$(id -u)" = 0 ]; then
    # postgres refuses to run as root: the cluster belongs to the postgres system user
    chown postgres: "$PGDATA"
  fi
  chmod 700 "$PGDATA"
  if [ ! -f "$PGDATA/PG_VERSION" ]; then
    as_pg "$PGBIN/initdb" -D "$PGDATA" -U postgres --auth=trust -E UTF8 --locale=C.UTF-8 >/dev/null
  fi
  if ! as_pg "$PGBIN/pg_ctl" -D "$PGDATA" status >/dev/null 2>&1; then
    as_pg "$PGBIN/pg_ctl" -D "$PGDATA" -w -l "$PGDATA/server.log" \
      -o "-c listen_addresses=127.0.0.1 -p $PGPORT -c unix_socket_directories=''" start >/dev/null
  fi
  if [ "$(psql_pg -d postgres -c "select 1 from pg_database where datname='torvelin'")" != 1 ]; then
    psql_pg -d postgres -c "CREATE DATABASE torvelin TEMPLATE template0 ENCODING 'UTF8'"
  fi
  psql_pg -d torvelin -c "CREATE EXTENSION IF NOT EXISTS citext"
  # the database counts as new while it holds no table
  local newdb=0
  if [ "$(psql_pg -d torvelin -c "select count(*) from pg_tables where schemaname='public'")" = 0 ]; then
    newdb=1
  fi
  if [ ! -f "$DLL" ] || [ -n "$(find "$HERE" -maxdepth 1 -name '*.vb' -newer "$DLL")" ]; then
    dotnet build "$HERE/SqlServer.vbproj" -nologo -v q >/dev/null
  fi
  if [ "$newdb" = 1 ]; then
    dotnet "$DLL" --init "$SCHEMA"
  fi
  if [ -f "$PIDFILE" ] && kill -0 "$(cat "$PIDFILE")" 2>/dev/null; then
    echo "stand-in already running (pid $(cat "$PIDFILE"))"
    return 0
  fi
  nohup dotnet "$DLL" >"$LOG" 2>&1 &
  echo $! >"$PIDFILE"
  for _ in $(seq 1 100); do
    if tds_up; then echo "SQL Server stand-in on 127.0.0.1:$TDS_PORT (PostgreSQL on 127.0.0.1:$PGPORT)"; return 0; fi
    if ! kill -0 "$(cat "$PIDFILE")" 2>/dev/null; then break; fi
    sleep 0.2
  done
  echo "stand-in failed to start; see $LOG" >&2
  cat "$LOG" >&2
  exit 1
}

stop() {
  [ -f "$RUN/pgdata-path" ] && PGDATA="$(cat "$RUN/pgdata-path")"
  if [ -f "$PIDFILE" ]; then
    local pid; pid="$(cat "$PIDFILE")"
    if kill -0 "$pid" 2>/dev/null; then kill "$pid"; fi
    rm -f "$PIDFILE"
  fi
  if [ -f "$PGDATA/PG_VERSION" ] && as_pg "$PGBIN/pg_ctl" -D "$PGDATA" status >/dev/null 2>&1; then
    as_pg "$PGBIN/pg_ctl" -D "$PGDATA" -m fast -w stop >/dev/null
  fi
  echo "stopped"
}

status() {
  [ -f "$RUN/pgdata-path" ] && PGDATA="$(cat "$RUN/pgdata-path")"
  local rc=0
  if [ -f "$PIDFILE" ] && kill -0 "$(cat "$PIDFILE")" 2>/dev/null; then echo "stand-in: running"; else echo "stand-in: stopped"; rc=1; fi
  if [ -f "$PGDATA/PG_VERSION" ] && as_pg "$PGBIN/pg_ctl" -D "$PGDATA" status >/dev/null 2>&1; then echo "postgres: running"; else echo "postgres: stopped"; rc=1; fi
  return $rc
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  status) status ;;
  *) echo "usage: $0 start|stop|status" >&2; exit 2 ;;
esac
