#!/bin/sh
# Builds everything and runs every test assembly under Mono (the README's test command).
set -e
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build Melretro.slnx -nologo -v q
# The registration wizard looks for the installed suite in the system directory, "/" under Mono.
cp 001_Melretro/bin/Melretro.RADIUS.Common.dll 001_Melretro/bin/Melretro.Radius.Server.Service.exe /
PIDS=""
trap 'kill $PIDS 2>/dev/null || true' EXIT
# --- SQL Server stand-in (database) ---
python3 stubs/SqlServer/sqlserver.py --fresh --db "${TMPDIR:-/tmp}/RadiusServer-tests.sqlite" & PIDS="$PIDS $!"
for i in $(seq 30); do python3 -c 'import socket; socket.create_connection(("127.0.0.1", 1433))' 2>/dev/null && break; sleep 1; done
# --- end SQL Server stand-in ---
# --- mail server for the service's notifications ---
export MELRETRO_MAILDIR="${TMPDIR:-/tmp}/melretro-mail"
rm -rf "$MELRETRO_MAILDIR"
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$MELRETRO_MAILDIR" & PIDS="$PIDS $!"
# --- end mail server ---
# --- admin site (nginx + fastcgi-mono-server4) ---
fastcgi-mono-server4 /applications=/:$PWD/006_RalveRen/src /socket=tcp:127.0.0.1:9000 >/dev/null 2>&1 & PIDS="$PIDS $!"
nginx -p 006_RalveRen/ -c nginx.conf & PIDS="$PIDS $!"
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/login.aspx && break; sleep 1; done
# --- end admin site ---
# One X server for all test assemblies; -noreset keeps it from resetting when a test closes its last window.
xvfb-run -a -s '-screen 0 1280x1024x24 -noreset' sh -c 'set -e; for t in tests/*/bin/*.Tests.dll; do
    mono "$(dirname "$t")/xunit.console.exe" "$t" -parallel none -noappdomain
done'
