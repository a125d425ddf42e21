#!/bin/sh
# Starts the stand-in for TEDEF's Oracle databases: PostgreSQL, run as user postgres on
# 127.0.0.1:${TEDEF_PG_PORT:-55432} with its data under .run/pgdata, and loads tedef.sql into a
# fresh database "tedef" on every start.  "start.sh stop" stops it.
set -e
here=$(cd "$(dirname "$0")" && pwd)
root=$(cd "$here/../.." && pwd)
port=${TEDEF_PG_PORT:-55432}
bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
data=$root/.run/pgdata
if [ "$1" = stop ]; then
    [ -s "$data/postmaster.pid" ] && runuser -u postgres -- "$bin/pg_ctl" -D "$data" -m fast -w stop >/dev/null
    exit 0
fi
mkdir -p "$root/.run"
if [ ! -s "$data/PG_VERSION" ]; then
    install -d -o postgres -g postgres "$data"
    runuser -u postgres -- "$bin/initdb" -D "$data" -A trust -U postgres >/dev/null
fi
if ! runuser -u postgres -- "$bin/pg_ctl" -D "$data" status >/dev/null 2>&1; then
    touch "$root/.run/postgres.log" && chown postgres "$root/.run/postgres.log"
    runuser -u postgres -- "$bin/pg_ctl" -D "$data" -l "$root/.run/postgres.log" \
        -o "-h 127.0.0.1 -p $port -k /tmp" -w start >/dev/null
fi
export PGOPTIONS=--client-min-messages=warning
psql="psql -q -X -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $port -U postgres"
$psql -d postgres -c "DROP DATABASE IF EXISTS tedef WITH (FORCE)" -c "CREATE DATABASE tedef" >/dev/null
$psql -d tedef -f "$here/tedef.sql" >/dev/null
echo "Base de datos (stand-in) lista en 127.0.0.1:$port, base tedef"
