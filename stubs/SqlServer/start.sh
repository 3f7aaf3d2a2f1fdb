#!/usr/bin/env bash
# SQL Server stand-in for this project's tests and example: start script. Run as root on Debian:
#   bash stubs/SqlServer/start.sh        sets up PostgreSQL (install, cluster, role root, database ventas),
#                                        builds and (re)starts the stand-in on 127.0.0.1 (SQLSTANDIN_PORT,
#                                        default 14330) and loads db/schema.sql through it when the
#                                        database has no tables yet.
#   bash stubs/SqlServer/start.sh fresh  the same on a new, empty database (the tests use it).
#   bash stubs/SqlServer/start.sh stop   stops the stand-in.
# The database is SQLSTANDIN_DB (default ventas). Log: /tmp/sqlserver-standin-PORT.log, pid: .pid beside it.
set -euo pipefail

here="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
port="${SQLSTANDIN_PORT:-14330}"
db="${SQLSTANDIN_DB:-ventas}"
log="/tmp/sqlserver-standin-$port.log"
pidfile="/tmp/sqlserver-standin-$port.pid"
dll="$here/bin/Release/net10.0/SqlServerStandIn.dll"

stop() {
    if [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; then
        kill "$(cat "$pidfile")"
        for _ in $(seq 50); do kill -0 "$(cat "$pidfile")" 2>/dev/null || break; sleep 0.1; done
    fi
    rm -f "$pidfile"
}

if [ "${1:-}" = stop ]; then stop; echo "SQL Server stand-in stopped"; exit 0; fi

# PostgreSQL: installed, a cluster running, role root and database ventas.
if ! ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql >/dev/null
fi
if [ -z "$(pg_lsclusters -h)" ]; then
    pg_createcluster "$(ls /usr/lib/postgresql | sort -V | tail -1)" main >/dev/null
fi
read -r pgver pgname _ pgstatus _ < <(pg_lsclusters -h | head -1)
[ "$pgstatus" = online ] || pg_ctlcluster "$pgver" "$pgname" start
as_pg() { runuser -u postgres -- "$@"; }
for _ in $(seq 30); do as_pg psql -qtAc 'SELECT 1' >/dev/null 2>&1 && break; sleep 0.5; done
if [ -z "$(as_pg psql -qtAc "SELECT 1 FROM pg_roles WHERE rolname = 'root'")" ]; then
    as_pg psql -qc 'CREATE ROLE root SUPERUSER LOGIN'
fi
if [ "${1:-}" = fresh ]; then stop; as_pg dropdb --if-exists --force "$db"; fi
if [ -z "$(as_pg psql -qtAc "SELECT 1 FROM pg_database WHERE datname = '$db'")" ]; then
    as_pg createdb -E UTF8 -T template0 --locale=C.UTF-8 -O root "$db"
fi
if [ -f "$here/compat.sql" ]; then
    psql -q -v ON_ERROR_STOP=1 -d "$db" -f "$here/compat.sql" >/dev/null
fi

# Build and (re)start the stand-in.
(cd "$here" && dotnet build -c Release -nologo -v q >/tmp/sqlserver-standin-build.log 2>&1) \
    || { cat /tmp/sqlserver-standin-build.log; exit 1; }
stop
if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then echo "port $port is in use by another process" >&2; exit 1; fi
nohup dotnet "$dll" --port "$port" --pg "Host=/var/run/postgresql;Username=root;Database=$db" >"$log" 2>&1 &
echo $! >"$pidfile"
for _ in $(seq 100); do
    if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then break; fi
    if ! kill -0 "$(cat "$pidfile")" 2>/dev/null; then cat "$log"; exit 1; fi
    sleep 0.2
done

# The project's schema, once: only into a database without tables.
schema="$here/../../db/schema.sql"
tables="$(psql -qtA -d "$db" -c "SELECT count(*) FROM information_schema.tables WHERE table_schema IN ('public', 'dbo')")"
if [ "$tables" = 0 ] && [ -f "$schema" ]; then
    dotnet "$dll" --pg "Host=/var/run/postgresql;Username=root;Database=$db" --load "$schema"
fi
echo "SQL Server stand-in listening on 127.0.0.1,$port (log $log)"
