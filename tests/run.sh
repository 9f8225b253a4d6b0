#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, starts the SQL Server stand-in on loopback with
# a fresh data folder, and runs the tests under Mono and Xvfb. The last line: N passed, N failed.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/SyncMasterNET.Tests/SyncMasterNET.Tests.vbproj -nologo -v q -clp:ErrorsOnly
port=14339
data=$(mktemp -d)
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe $port "$data" Settings sql/schema.sql > "$data/server.log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null; rm -rf "$data"' EXIT
for i in $(seq 50); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
MONO_IOMAP=all xvfb-run -a mono tests/SyncMasterNET.Tests/bin/Debug/net48/SyncMasterNET.Tests.exe $port
