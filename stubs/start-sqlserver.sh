#!/usr/bin/env bash
# Starts/stops the SQL Server stand-in (stubs/SqlServer, not SQL Server) on 127.0.0.1:${ERP_SQL_PORT:-14330}
# over a private PostgreSQL 15 cluster (unix socket only, run as user postgres) in ${ERP_STATE}, default
# ${TMPDIR:-/tmp}/erp-sqlserver. "start" builds the stand-in if needed, (re)starts both on an empty database
# erp and loads database/schema.sql through the stand-in (stubs/sqlcmd.cs under Mono). Run as root.
# Usage: start-sqlserver.sh start [more.sql ...] | stop   (the extra files load after the schema)
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
st="${ERP_STATE:-${TMPDIR:-/tmp}/erp-sqlserver}" port="${ERP_SQL_PORT:-14330}"
bin=/usr/lib/postgresql/15/bin dll="$here/SqlServer/bin/Release/net10.0/SqlServer.dll"
pg() { runuser -u postgres -- "$@"; }

stop() {
  if [ -f "$st/sqlserver.pid" ]; then kill "$(cat "$st/sqlserver.pid")" 2>/dev/null || true; rm -f "$st/sqlserver.pid"; fi
  if [ -f "$st/pg/postmaster.pid" ]; then pg "$bin/pg_ctl" -D "$st/pg" -m fast -w stop >/dev/null 2>&1 || true; fi
  for i in $(seq 50); do (echo >/dev/tcp/127.0.0.1/"$port") 2>/dev/null || return 0; sleep 0.1; done
}

case "${1:-}" in
  stop) stop; exit 0 ;;
  start) stop; trap stop ERR ;;
  *) echo "usage: $0 start|stop"; exit 2 ;;
esac

if [ ! -f "$dll" ] || [ -n "$(find "$here/SqlServer" -maxdepth 1 \( -name '*.cs' -o -name '*.csproj' \) -newer "$dll")" ]; then
  dotnet build "$here/SqlServer/SqlServer.csproj" -c Release -nologo -v q -clp:ErrorsOnly >&2
fi
mkdir -p "$st/run"; chmod 755 "$st"; chown postgres "$st/run"
if [ ! -f "$st/pg/PG_VERSION" ]; then
  rm -rf "$st/pg"; mkdir "$st/pg"; chown postgres "$st/pg"
  pg "$bin/initdb" -D "$st/pg" -U postgres -A trust -E UTF8 --no-locale --no-sync >/dev/null
fi
pg "$bin/pg_ctl" -D "$st/pg" -l "$st/run/pg.log" -w start \
  -o "-c listen_addresses='' -c unix_socket_directories='$st/run' -c max_connections=300 -c fsync=off" >/dev/null
PGOPTIONS="-c client_min_messages=warning" pg "$bin/psql" -h "$st/run" -qX -d postgres -c "DROP DATABASE IF EXISTS erp" -c "CREATE DATABASE erp" >/dev/null

nohup dotnet "$dll" --port "$port" --pg "Host=$st/run;Username=postgres;Database=erp" >"$st/sqlserver.log" 2>&1 &
echo $! > "$st/sqlserver.pid"
for i in $(seq 300); do (echo >/dev/tcp/127.0.0.1/"$port") 2>/dev/null && break; sleep 0.1; done
(echo >/dev/tcp/127.0.0.1/"$port") 2>/dev/null || { echo "SQL Server stand-in did not start"; cat "$st/sqlserver.log"; stop; exit 1; }

cs="Data Source=127.0.0.1,$port;Initial Catalog=ERP;User ID=sa;Password=sa"
if [ ! -f "$st/sqlcmd.exe" ] || [ "$here/sqlcmd.cs" -nt "$st/sqlcmd.exe" ]; then
  mcs -nologo -r:System.Data.dll -out:"$st/sqlcmd.exe" "$here/sqlcmd.cs"
fi
mono "$st/sqlcmd.exe" "$cs" "$here/../database/schema.sql"
for f in "${@:2}"; do mono "$st/sqlcmd.exe" "$cs" "$f"; done
echo "$cs"
