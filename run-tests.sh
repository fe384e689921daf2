#!/usr/bin/env bash
# Builds the solution and runs every test assembly under Mono (Xvfb for WinForms message boxes).
# Prints the totals alone on the last line as "N passed, N failed"; exits non-zero on any failure.
set -u
cd "$(dirname "$0")"
export MONO_REGISTRY_PATH="${MONO_REGISTRY_PATH:-$(mktemp -d)}" MONO_IOMAP=all
dotnet build RapiDose.sln -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
passed=0; failed=0; rc=0
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
  out=$(timeout 900 xvfb-run -a mono "$runner" "$dll" -noshadow 2>&1); code=$?
  echo "$out"
  line=$(echo "$out" | grep -E 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' | tail -1)
  if [ -z "$line" ]; then echo "$dll: did not run"; failed=$((failed + 1)); rc=1; continue; fi
  t=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/'); e=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
  f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/'); s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  passed=$((passed + t - f - s)); failed=$((failed + f + e))
  [ "$code" -eq 0 ] && [ "$f" -eq 0 ] && [ "$e" -eq 0 ] || rc=1
done
echo "$passed passed, $failed failed"
exit $rc
