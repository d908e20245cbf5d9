#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, starts the stand-ins, runs the tests under
# Xvfb and prints 'N passed, N failed'. Exits non-zero when a test fails.
set -e
cd "$(dirname "$0")/.."
dotnet build stubs/Stubs.vbproj -nologo -v q
dotnet build tests/DRALETO.Tests.vbproj -nologo -v q
log=$(mktemp); stubslog=${STUBS_LOG:-$(mktemp)}
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
mono stubs/bin/Debug/Stubs.exe > "$stubslog" 2>&1 &
stubs=$!
trap 'kill $stubs' EXIT
for i in $(seq 50); do curl -s http://127.0.0.1:18080/ping >/dev/null && break; sleep 0.2; done
set +e
MONO_IOMAP=all xvfb-run -a mono "$runner" tests/bin/Debug/DRALETO.Tests.dll -noshadow -parallel none "$@" > "$log" 2>&1
rc=$?
cat "$log"
line=$(grep -E "Total: [0-9]+" "$log" | tail -1)
total=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/'); failed=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
errors=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/'); skipped=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
echo "$((total - failed - errors - skipped)) passed, $((failed + errors)) failed"
exit $rc
