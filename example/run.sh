#!/usr/bin/env bash
# Starts mpesaIntegration as the POS does: builds what is not built, starts the SQL Server and
# gateway stand-ins when they are not running (they stay up; stop them with example/run.sh stop),
# then calls the library through example/ and prints its answer.
# Usage: example/run.sh METHOD 'REQUEST_JSON'
set -e
cd "$(dirname "$0")/.."
state=${MPESA_STATE:-/tmp/mpesa-pos}
if [ "$1" = stop ]; then
    pkill -f "stubs/(sqlserver|gateway).py" || true
    exit 0
fi
mkdir -p "$state"
dotnet build example -v q -nologo > "$state/build.log" || { cat "$state/build.log"; exit 1; }
up() { (echo > "/dev/tcp/127.0.0.1/$1") 2> /dev/null; }
up 14330 || nohup python3 stubs/sqlserver.py 14330 "$state" > "$state/sqlserver.log" 2>&1 &
up 18080 || nohup python3 stubs/gateway.py 18080 "$state/RPOS7.db" 600100 SP600100 'Mpesa#2026' > "$state/gateway.log" 2>&1 &
for _ in $(seq 50); do up 14330 && up 18080 && break; sleep 0.2; done
MONO_IOMAP=all http_proxy=http://127.0.0.1:18080 mono example/bin/Debug/net48/mpesaHost.exe "$@"
