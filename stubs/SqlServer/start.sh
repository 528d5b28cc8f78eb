#!/usr/bin/env bash
# Builds the SQL Server stand-in, (re)starts it in the background and waits until its port answers.
# Port: SQLSERVER_PORT (default 14330); login: SQLSERVER_USER / SQLSERVER_PASSWORD (default sa / Program.1).
set -euo pipefail
cd "$(dirname "$0")"
PORT="${SQLSERVER_PORT:-14330}"
mkdir -p bin
dotnet build -c Release --nologo -v q SqlServer.csproj >bin/build.log 2>&1 || { cat bin/build.log >&2; exit 1; }
PIDFILE=bin/sqlserver.pid
if [ -f "$PIDFILE" ] && grep -qs SqlServer.dll "/proc/$(cat "$PIDFILE")/cmdline"; then
  kill "$(cat "$PIDFILE")"
  while kill -0 "$(cat "$PIDFILE")" 2>/dev/null; do sleep 0.1; done
fi
nohup dotnet bin/Release/net10.0/SqlServer.dll "$PORT" >bin/sqlserver.log 2>&1 </dev/null &
echo $! >"$PIDFILE"
for _ in $(seq 1 150); do
  if grep -q "stand-in on" bin/sqlserver.log && (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null; then exit 0; fi
  kill -0 "$(cat "$PIDFILE")" 2>/dev/null || break
  sleep 0.2
done
echo "SQL Server stand-in did not answer on 127.0.0.1:$PORT" >&2
cat bin/sqlserver.log >&2
exit 1
