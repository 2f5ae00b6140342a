#!/usr/bin/env bash
# Builds and runs the console example under Mono against the teltadex database (set up if missing).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
./db.sh
dotnet build example/TeltaDex.Example.vbproj -c Release -nologo -v q -clp:ErrorsOnly
mono example/bin/Release/net48/TeltaDex.Example.exe
