#!/bin/bash
# Stand-in for Microsoft SQL Server: starts a private PostgreSQL with the sample databases and the TDS
# replacement (SqlServer.vbproj) in front of it. Idempotent; run as root.
set -e
D=$(cd "$(dirname "$0")" && pwd)
P=${JK_PG_PORT:-5499}; T=${JK_TDS_PORT:-1433}; G=/tmp/jk_dorrelor4_pg
B=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
export JK_PG=${JK_PG:-"Host=localhost;Port=$P;Username=postgres"}
if ! $B/pg_isready -q -h /tmp -p $P; then
  if [ ! -f $G/PG_VERSION ]; then
    mkdir -p $G && chown postgres $G
    su postgres -c "$B/initdb -A trust -U postgres -E UTF8 --locale=C.UTF-8 -D $G" >/dev/null
  fi
  su postgres -c "$B/pg_ctl -D $G -w -l /tmp/jk_dorrelor4_pg.log -o '-p $P -k /tmp -c listen_addresses=localhost' start" >/dev/null
fi
q() { psql -h /tmp -p $P -U postgres -X -q -v ON_ERROR_STOP=1 "$@"; }
mk() {
  local d=$1; shift
  [ "$(q -d postgres -tAc "SELECT 1 FROM pg_database WHERE datname='$d'")" = 1 ] && return
  q -d postgres -c "CREATE DATABASE $d" -c "ALTER DATABASE $d SET search_path = dbo, public"
  for f in "$@" funkcje; do
    q -d $d -f "$D/sql/$f.sql" >/dev/null || { q -d postgres -c "DROP DATABASE $d"; exit 1; }
  done
}
mk cdn_knf_konfiguracja konfiguracja
mk cdn_firma1 firma firma1 wyliczenia
mk cdn_firma2 firma firma2 wyliczenia
up() { (exec 3<>/dev/tcp/127.0.0.1/$T) 2>/dev/null; }
if ! up; then
  dotnet build "$D/SqlServer.vbproj" -c Release -v q -nologo >/tmp/jk_sqlserver_build.log 2>&1 || { cat /tmp/jk_sqlserver_build.log; exit 1; }
  JK_TDS_PORT=$T setsid nohup dotnet "$D/bin/Release/net10.0/SqlServer.dll" >/tmp/jk_sqlserver.log 2>&1 </dev/null &
  for i in $(seq 60); do up && break; sleep 0.5; done
  up || { cat /tmp/jk_sqlserver.log; exit 1; }
fi
