#!/usr/bin/env bash
# Builds Program and runs all its tests: installs what is missing, starts the stand-ins and the
# host (./start.sh), runs the tests, and stops what it started.
# Ends with the line "N passed, N failed, N skipped"; exits non-zero when the build or a test fails.
set -u
cd "$(dirname "$0")"
./start.sh || { ./stop.sh; exit 1; }
export DISPLAY=:99
out=$(mktemp)
dotnet test --no-build Program.slnx 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
./stop.sh
sed -nE 's/.*Failed: +([0-9]+), Passed: +([0-9]+), Skipped: +([0-9]+).*/\1 \2 \3/p' "$out" |
    awk '{ f += $1; p += $2; s += $3 } END { print p " passed, " f " failed, " s " skipped" }'
rm -f "$out"
exit $rc
