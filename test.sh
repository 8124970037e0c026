#!/usr/bin/env bash
# Installs what is missing, builds, seeds the regional settings and runs every test.
# Ends with a line "N passed, N failed" and exits non-zero on any failure.
set -u
cd "$(dirname "$0")"
need=""
command -v mono >/dev/null || need="$need mono-complete"
command -v xvfb-run >/dev/null || need="$need xvfb xauth"
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null || exit 1
fi
dotnet build JustDeals.slnx -nologo -v q -clp:ErrorsOnly || exit 1
mono stubs/RegionalSettings/bin/Debug/net48/RegionalSettings.exe || exit 1
cd tests/JustDeals.Tests/bin/Debug/net48 || exit 1
MONO_IOMAP=all timeout 1800 xvfb-run -a mono xunit.console.exe JustDeals.Tests.dll -noappdomain 2>&1 | tee test-run.log
summary=$(grep -E "Total: [0-9]+" test-run.log | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
if [ -z "$summary" ]; then echo "0 passed, 1 failed"; exit 1; fi
failed=$((failed + errors))
echo "$((total - failed - skipped)) passed, $failed failed"
[ "$failed" -eq 0 ]
