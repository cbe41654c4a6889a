#!/usr/bin/env bash
# Builds the whole solution, starts what the tests need, runs every test project and stops
# what it started. Ends with one line: "tests: N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"

dotnet build BackEnd.slnx -nologo -v quiet -clp:ErrorsOnly || exit 1

log=$(mktemp)
dotnet test BackEnd.slnx --no-build -nologo 2>&1 | tee "$log"
status=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
failed=$(grep -oE 'Failed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
rm -f "$log"
echo "tests: $passed passed, $failed failed"
exit "$status"
