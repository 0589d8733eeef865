#!/usr/bin/env bash
# Starts the stand-ins of stubs/ (the SQL Server one holds the neighbourhoods of 007_EVTADOR/db) and runs the
# example program under Mono, inside Xvfb where there is no display. Closing its window stops the stand-ins.
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build example/Exemplo/Exemplo.vbproj -c Release -v:q -nologo >/dev/null || exit 1
trap '. stubs/stop.sh' EXIT
. stubs/start.sh || exit 1
if [ -n "${DISPLAY:-}" ]; then
  mono example/Exemplo/bin/Release/net48/Exemplo.exe
else
  xvfb-run -a -s "-screen 0 1024x768x24" mono example/Exemplo/bin/Release/net48/Exemplo.exe
fi
