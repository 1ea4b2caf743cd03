#!/usr/bin/env bash
# Builds SnipPit and the SQL Server stand-in, starts the stand-in on 127.0.0.1:1433 with the
# database kept in run/, and runs the form from run/ until it exits.
# Usage: ./start.sh [--manual] [LOGIN ...]
#   --manual  line 2 of the settings file is 0 (manual author mode) instead of -1 (AutoAuthor)
#   LOGIN     more logins the stand-in accepts, beside the current user; all share one password
set -euo pipefail
cd "$(dirname "$0")"
mode=-1
if [ "${1:-}" = "--manual" ]; then mode=0; shift; fi
dotnet build src/SnipPitDT.vbproj -v q -nologo
dotnet build stubs/SqlServerStandIn.vbproj -v q -nologo
password=$(head -c 12 /dev/urandom | base64 | tr -dc 'A-Za-z0-9')
logins=()
for login in "$(id -un)" "$@"; do logins+=("$login=$password"); done
mkdir -p "run/C:/Program Files/SnipPit"
dotnet stubs/bin/Debug/net10.0/SqlServerStandIn.dll 1433 run/SnipPit.db "${logins[@]}" &
server=$!
trap 'kill $server' EXIT
until (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; do kill -0 $server; sleep 0.2; done
sed -e "1s/.*/127.0.0.1/" -e "2s/.*/$mode/" -e "3s/.*/$password/" src/SnipPit.ini > "run/C:/Program Files/SnipPit/SnipPit.ini"
cd run && MONO_IOMAP=all mono ../src/bin/Debug/net48/SnipPitDT.exe
