#!/usr/bin/env bash
# Builds the example, starts the SQL Server stand-in on a fresh database, runs the example under
# Mono (InitNew finds no tables and runs Update.exe) and stops the stand-in.
set -euo pipefail
cd "$(dirname "$0")/../.."
dotnet build UserManagement/Example/Example.vbproj -v quiet -nologo
dotnet build stubs/SqlServer/SqlServer.csproj -v quiet -nologo
data=$(mktemp -d)
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14330 "$data" example Example-1 > "$data/server.log" &
server=$!
trap 'kill $server; rm -rf "$data"' EXIT
sleep 2
out=UserManagement/Example/bin/Debug/net48
cp UserManagement/Example/UserManagement.ini "$out/UserManagement.ini"
MONO_IOMAP=all mono "$out/Example.exe"
