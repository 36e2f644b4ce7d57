#!/usr/bin/env bash
# Starts what SynchroServer needs in place of SQL Server, or stops it again:
#   stubs/standin.sh start [data.sql]
#                            PostgreSQL 15 as user postgres in a throwaway data folder on a loopback
#                            port, the database with src/SynchroServer.sql (and data.sql if given),
#                            and the SQL Server stand-in (stubs/SqlServerStandIn) on 127.0.0.1:$STANDIN_PORT
#   stubs/standin.sh stop    stops both and removes the data folder
# The database, user and password are the ones src/App.config names.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
run=${STANDIN_RUN:-/tmp/synchroserver-standin}
pg_port=${STANDIN_PG_PORT:-55432}
port=${STANDIN_PORT:-1433}
database=SynchroServer
user=sa
password=standin
pg_bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)

as_postgres() {
  if [ "$(id -u)" = 0 ]; then su postgres -s /bin/bash -c "$*"; else bash -c "$*"; fi
}

stop() {
  if [ -f "$run/standin.pid" ]; then
    pid=$(cat "$run/standin.pid")
    kill "$pid" 2>/dev/null || true
    for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
    kill -9 "$pid" 2>/dev/null || true
  fi
  if [ -d "$run/pg" ]; then as_postgres "'$pg_bin/pg_ctl' -D '$run/pg' -m fast -w stop" >/dev/null 2>&1 || true; fi
  rm -rf "$run"
}

start() {
  stop
  mkdir -p "$run"
  if [ "$(id -u)" = 0 ]; then chown postgres "$run"; fi
  as_postgres "'$pg_bin/initdb' -D '$run/pg' -U postgres --auth=trust -E UTF8 --locale=C.UTF-8" >"$run/initdb.log"
  as_postgres "'$pg_bin/pg_ctl' -D '$run/pg' -l '$run/pg.log' -w -o \"-p $pg_port -k '$run' -c listen_addresses=127.0.0.1\" start" >/dev/null
  psql -q -h 127.0.0.1 -p "$pg_port" -U postgres -c "CREATE DATABASE \"$database\"" >/dev/null
  for sql in "$here/../src/SynchroServer.sql" "$@"; do
    psql -q -h 127.0.0.1 -p "$pg_port" -U postgres -d "$database" -v ON_ERROR_STOP=1 -f "$sql" >/dev/null
  done
  dotnet build -nologo -v q -o "$run/standin" "$here/SqlServerStandIn/SqlServerStandIn.vbproj" >"$run/build.log" || { cat "$run/build.log"; exit 1; }
  nohup dotnet "$run/standin/SqlServerStandIn.dll" --port "$port" --user "$user" --password "$password" \
    --pg "Host=127.0.0.1;Port=$pg_port;Username=postgres" >"$run/standin.log" 2>&1 &
  echo $! >"$run/standin.pid"
  for _ in $(seq 100); do
    kill -0 "$(cat "$run/standin.pid")" 2>/dev/null || break
    if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then echo "SQL Server stand-in on 127.0.0.1:$port, PostgreSQL on 127.0.0.1:$pg_port"; return; fi
    sleep 0.2
  done
  cat "$run/standin.log"
  exit 1
}

case "${1:-start}" in
  start) shift; start "$@" ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
