#!/bin/sh
# Builds the site and the stand-ins and serves the site on http://127.0.0.1:8080/ until Ctrl-C.
# With a command (./start.sh dotnet test tests) it runs that command instead, stops all and exits with its result.
set -e
cd "$(dirname "$0")"
ROOT=$(pwd)
dotnet build src/tmAct.vbproj
dotnet build stubs/Servers
mkdir -p run
cp stubs/Servers/keys.txt run/keys.txt
trap 'kill $PIDS 2>/dev/null; wait' EXIT
trap 'exit 130' INT TERM
dotnet stubs/Servers/bin/Debug/net10.0/Servers.dll run run/keys.txt \
    tmAct=src/App_Data/schema.sql+stubs/Servers/budget.sql HR=stubs/Servers/hr.sql &
PIDS="$!"
PATH="$ROOT/stubs:$PATH" fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:9000 &
PIDS="$PIDS $!"
nginx -p "$ROOT/" -c nginx.conf &
PIDS="$PIDS $!"
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/Default.aspx && break; sleep 2; done
if [ $# -gt 0 ]; then "$@"; else echo "Serving http://127.0.0.1:8080/ (Ctrl-C stops)"; wait; fi
