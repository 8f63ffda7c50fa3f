#!/usr/bin/env bash
# Builds Program and runs all its tests. Installs what is missing first (Debian packages, NuGet restore).
# Ends with the line "N passed, N failed, N skipped"; exits non-zero when the build or a test fails.
set -u
cd "$(dirname "$0")"
export DEBIAN_FRONTEND=noninteractive
if ! command -v mono >/dev/null; then
    apt-get update -qq && apt-get install -y -qq mono-complete >/dev/null || exit 1
fi
out=$(mktemp)
dotnet test Program.slnx 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
sed -nE 's/.*Failed: +([0-9]+), Passed: +([0-9]+), Skipped: +([0-9]+).*/\2 passed, \1 failed, \3 skipped/p' "$out"
rm -f "$out"
exit $rc
