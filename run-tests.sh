#!/usr/bin/env bash
# Builds the library and its tests, loads the schema into a fresh PostgreSQL database on
# 127.0.0.1 (starting the server and creating the teltadex role if needed), then runs the tests
# under Mono with xunit's console runner.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all

if ! pg_isready -q -h 127.0.0.1 -p 5432; then
    version=$(ls /usr/lib/postgresql | sort -n | tail -1)
    pg_lsclusters -h | grep -q "^$version main" || pg_createcluster "$version" main
    pg_ctlcluster "$version" main start
    for _ in $(seq 30); do pg_isready -q -h 127.0.0.1 -p 5432 && break; sleep 1; done
fi
as_postgres() { su postgres -c "$*"; }
as_postgres "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname = 'teltadex'\"" | grep -q 1 \
    || as_postgres "psql -qc \"CREATE ROLE teltadex LOGIN PASSWORD 'teltadex'\""
as_postgres "dropdb --if-exists teltadex"
as_postgres "createdb -O teltadex teltadex"
PGPASSWORD=teltadex psql -q -h 127.0.0.1 -U teltadex -d teltadex -v ON_ERROR_STOP=1 -f src/Database/TeltaDex.sql

dotnet build tests/TeltaDex.Tests/TeltaDex.Tests.vbproj -c Release -nologo -v q -clp:ErrorsOnly
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
status=0
mono "$runner" tests/TeltaDex.Tests/bin/Release/net48/TeltaDex.Tests.dll -noshadow "$@" | tee /tmp/teltadex-tests.log || status=$?
# The plain closing line: N passed, N failed.
grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' /tmp/teltadex-tests.log \
    | awk -F'[:,] *' '{ print "tests: " $2 - $4 - $6 - $8 " passed, " $4 + $6 " failed, " $8 " skipped" }'
exit $status
