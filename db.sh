#!/usr/bin/env bash
# Starts PostgreSQL on 127.0.0.1:5432 if it is not running and creates the teltadex role if it is
# missing. With "fresh" it drops the teltadex database and loads the schema into a new one;
# without, it loads the schema only when the database does not exist yet.
set -euo pipefail
cd "$(dirname "$0")"

if ! pg_isready -q -h 127.0.0.1 -p 5432; then
    version=$(ls /usr/lib/postgresql | sort -n | tail -1)
    pg_lsclusters -h | grep -q "^$version main" || pg_createcluster "$version" main
    pg_ctlcluster "$version" main start
    for _ in $(seq 30); do pg_isready -q -h 127.0.0.1 -p 5432 && break; sleep 1; done
fi
as_postgres() { su postgres -c "$*"; }
as_postgres "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname = 'teltadex'\"" | grep -q 1 \
    || as_postgres "psql -qc \"CREATE ROLE teltadex LOGIN PASSWORD 'teltadex'\""
[ "${1:-}" = fresh ] && as_postgres "dropdb --if-exists teltadex"
if ! as_postgres "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'teltadex'\"" | grep -q 1; then
    as_postgres "createdb -O teltadex teltadex"
    PGPASSWORD=teltadex psql -q -h 127.0.0.1 -U teltadex -d teltadex -v ON_ERROR_STOP=1 -f src/Database/TeltaDex.sql
fi
