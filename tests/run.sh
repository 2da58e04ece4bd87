#!/bin/sh
# Builds everything and runs every test assembly under Mono (the README's test command).
set -e
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build Melretro.slnx -nologo -v q
XUNIT=$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
PIDS=""
trap 'kill $PIDS 2>/dev/null || true' EXIT
# --- SQL Server stand-in (database) ---
# --- end SQL Server stand-in ---
# --- admin site (nginx + fastcgi-mono-server4) ---
# --- end admin site ---
for t in tests/*/bin/*.Tests.dll; do
    xvfb-run -a mono "$XUNIT" "$t" -parallel none
done
