#!/usr/bin/env bash
# Builds everything and runs every test (Quadrill's and Thorium's) under Xvfb with Mono.
set -uo pipefail
cd "$(dirname "$0")"
dotnet build Quadrill.slnx || exit 1
export MONO_IOMAP=all
status=0
log=$(mktemp)
for tests in 001_Quadrill/tests/bin/Debug/net48/Quadrill.Tests.dll 002_Thorium/tests/bin/Debug/net48/Thorium.Tests.dll; do
  (cd "$(dirname "$tests")" && xvfb-run -a mono xunit.console.exe "$(basename "$tests")" -noappdomain) 2>&1 | tee -a "$log"
  [ "${PIPESTATUS[0]}" -eq 0 ] || status=1
done
awk '/Total: /{gsub(",", ""); for (i = 1; i <= NF; i++) { if ($i == "Total:") t += $(i+1); if ($i == "Failed:" || $i == "Errors:") f += $(i+1) } }
     END { print "Tests: " t - f " passed, " f " failed" }' "$log"
rm -f "$log"
exit $status
