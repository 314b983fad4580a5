#!/bin/sh
# Starts ComprasPOST under Mono (under xvfb-run where there is no display), with the SQL Server and
# compras API stand-ins of stubs/ on 127.0.0.1. Its arguments go to the program: ./start.sh /post
# Settings: SQLSERVER_PORT (14330), API_PORT (8088), API_TOKEN (YOUR_API_TOKEN),
# COMPRAS_DATA (~/.ComprasPOST: sqlserver/ holds the databases, api/ what the API got).
set -e
cd "$(dirname "$0")"
for project in src stubs/SqlServer stubs/ComprasApi; do dotnet build -v q -nologo -clp:NoSummary "$project"; done
data=${COMPRAS_DATA:-$HOME/.ComprasPOST}
mkdir -p "$data/sqlserver"
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "${SQLSERVER_PORT:-14330}" "$data/sqlserver" &
sqlserver=$!
mono stubs/ComprasApi/bin/Debug/net48/ComprasApi.exe "${API_PORT:-8088}" "${API_TOKEN:-YOUR_API_TOKEN}" "$data/api" &
api=$!
sleep 1
trap 'kill $sqlserver $api' EXIT
export MONO_IOMAP=all
if [ -n "$DISPLAY" ]; then
    mono src/bin/Debug/net48/ComprasPOST.exe "$@"
else
    xvfb-run -a mono src/bin/Debug/net48/ComprasPOST.exe "$@"
fi
