#!/usr/bin/env bash
# Builds the library and its tests, loads the schema into a fresh PostgreSQL database on
# 127.0.0.1 (db.sh starts the server and creates the teltadex role if needed), then runs the
# tests under Mono with xunit's console runner.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all

./db.sh fresh

dotnet build tests/TeltaDex.Tests/TeltaDex.Tests.vbproj -c Release -nologo -v q -clp:ErrorsOnly
runner=$(dotnet nuget locals global-packages -l | awk '/^global-packages:/ {print $2}')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
mono "$runner" tests/TeltaDex.Tests/bin/Release/net48/TeltaDex.Tests.dll -noshadow "$@"
