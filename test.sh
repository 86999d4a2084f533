#!/usr/bin/env bash
# Builds every project and runs all tests under Mono (Xvfb for the forms).
set -o pipefail
cd "$(dirname "$0")"
dotnet build All.sln -nologo -v q || exit 1
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export MONO_IOMAP=all
out=$(mktemp -d)
# Xvfb for the forms: it picks a free display and writes its number once it takes connections.
Xvfb -displayfd 3 -screen 0 1280x1024x24 -nolisten tcp 3>"$out/display" 2>"$out/xvfb.log" &
xvfb_pid=$!
trap 'kill $xvfb_pid 2>/dev/null; rm -rf "$out"' EXIT
for i in $(seq 300); do [ -s "$out/display" ] || ! kill -0 $xvfb_pid 2>/dev/null && break; sleep 0.1; done
[ -s "$out/display" ] || { cat "$out/xvfb.log"; echo "Xvfb did not start"; echo "0 passed, 1 failed"; exit 1; }
export DISPLAY=:$(cat "$out/display")
mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow -parallel none "$@" | tee "$out/xunit.out"
rc=$?
kill -0 $xvfb_pid 2>/dev/null || { cat "$out/xvfb.log"; echo "Xvfb ended during the tests"; }
summary=$(grep -E "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+" "$out/xunit.out" | tail -1)
total=$(echo "$summary" | sed -E 's/.*Total: ([0-9]+).*/\1/')
failed=$(echo "$summary" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
errors=$(echo "$summary" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
skipped=$(echo "$summary" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
[ -n "$total" ] || { echo "0 passed, 1 failed"; exit 1; }
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
exit $rc
