#!/usr/bin/env bash
# Builds every project, starts the SQL Server stand-in on 127.0.0.1:1433 over a fresh data folder,
# and runs every test under Mono and Xvfb.
set -e
cd "$(dirname "$0")"
dotnet build SOS.slnx
export SQL_DATA_FOLDER="$(mktemp -d)"
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 "$SQL_DATA_FOLDER" &
trap "kill $!" EXIT
for i in $(seq 100); do (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1024x768x24" dotnet test SOS.slnx --no-build -m:1
