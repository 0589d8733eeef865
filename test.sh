#!/usr/bin/env bash
# Builds the solution and runs every test project under Mono (inside Xvfb, for the WinForms tests),
# with the stand-ins of stubs/ started first. Ends with one line: "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build EVTADOR.sln -c Release -v:q -nologo || { echo "0 passed, 1 failed"; exit 1; }
if [ -f stubs/start.sh ]; then
  trap '. stubs/stop.sh' EXIT
  . stubs/start.sh || { echo "0 passed, 1 failed"; exit 1; }
fi
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
passed=0; failed=0
for dll in tests/*/bin/Release/net48/*.Tests.dll; do
  out=$(xvfb-run -a -s "-screen 0 1024x768x24" mono "$runner" "$dll" -noshadow 2>&1)
  echo "$out" | grep -vE '^\s*(Discover|Start|Finish)' | tail -n 40
  line=$(echo "$out" | grep -E 'Total: [0-9]+' | tail -n 1)
  if [ -z "$line" ]; then failed=$((failed + 1)); continue; fi
  total=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/')
  err=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
  fail=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
  skip=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  passed=$((passed + total - fail - skip)); failed=$((failed + fail + err))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
