#!/bin/bash
# Stand-in for Microsoft SQL Server: starts a private PostgreSQL with the sample databases and the TDS
# replacement (SqlServer.vbproj) in front of it. Idempotent; run as root.
set -e
DIR=$(cd "$(dirname "$0")" && pwd)
PG_PORT=${JK_PG_PORT:-5499}; TDS_PORT=${JK_TDS_PORT:-1433}; PG_DATA=/tmp/jk_dorrelor4_pg
PG_BIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
export JK_PG=${JK_PG:-"Host=localhost;Port=$PG_PORT;Username=postgres"}
if ! $PG_BIN/pg_isready -q -h /tmp -p $PG_PORT; then
  if [ ! -f $PG_DATA/PG_VERSION ]; then
    mkdir -p $PG_DATA && chown postgres $PG_DATA
    su postgres -c "$PG_BIN/initdb -A trust -U postgres -E UTF8 --locale=C.UTF-8 -D $PG_DATA" >/dev/null
  fi
  su postgres -c "$PG_BIN/pg_ctl -D $PG_DATA -w -l /tmp/jk_dorrelor4_pg.log -o '-p $PG_PORT -k /tmp -c listen_addresses=localhost' start" >/dev/null
fi
run_sql() { psql -h /tmp -p $PG_PORT -U postgres -X -q -v ON_ERROR_STOP=1 "$@"; }
create_database() {
  local db=$1; shift
  [ "$(run_sql -d postgres -tAc "SELECT 1 FROM pg_database WHERE datname='$db'")" = 1 ] && return
  run_sql -d postgres -c "CREATE DATABASE $db" -c "ALTER DATABASE $db SET search_path = dbo, public"
  for script in "$@" funkcje; do
    run_sql -d $db -f "$DIR/sql/$script.sql" >/dev/null || { run_sql -d postgres -c "DROP DATABASE $db"; exit 1; }
  done
}
create_database cdn_knf_konfiguracja konfiguracja
create_database cdn_firma1 firma firma1 wyliczenia
create_database cdn_firma2 firma firma2 wyliczenia
listening() { (exec 3<>/dev/tcp/127.0.0.1/$TDS_PORT) 2>/dev/null; }
if ! listening; then
  dotnet build "$DIR/SqlServer.vbproj" -c Release -v q -nologo >/tmp/jk_sqlserver_build.log 2>&1 || { cat /tmp/jk_sqlserver_build.log; exit 1; }
  JK_TDS_PORT=$TDS_PORT setsid nohup dotnet "$DIR/bin/Release/net10.0/SqlServer.dll" >/tmp/jk_sqlserver.log 2>&1 </dev/null &
  for i in $(seq 60); do listening && break; sleep 0.5; done
  listening || { cat /tmp/jk_sqlserver.log; exit 1; }
fi
