#!/usr/bin/env bash
# Starts SyncMasterNET under Mono: builds it and the stand-ins, starts the SQL Server stand-in on
# loopback (databases in data/), writes tidplan.ini beside the exe pointing at it when there is
# none yet, and runs the program with MONO_IOMAP=all, under Xvfb when no display is set.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/SyncMasterNET.vbproj -nologo -v q -clp:ErrorsOnly
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q -clp:ErrorsOnly
port=${SQL_PORT:-14330}
exe=src/bin/Debug/net48
mkdir -p data
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe $port data Settings sql/schema.sql > data/server.log 2>&1 &
server=$!
trap 'kill $server 2>/dev/null' EXIT
for i in $(seq 50); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
[ -f $exe/tidplan.ini ] || printf '[Databas]\r\nPath=%s\r\n[Connection]\r\nServerName=127.0.0.1,%s\r\nAuthentication=1\r\nUsername=sa\r\nPassword=sa\r\n' "$PWD/data" $port > $exe/tidplan.ini
if [ -n "${DISPLAY:-}" ]; then
  MONO_IOMAP=all mono $exe/SyncMasterNET.exe
else
  MONO_IOMAP=all xvfb-run -a mono $exe/SyncMasterNET.exe
fi
