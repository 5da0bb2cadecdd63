#!/usr/bin/env bash
# Builds every project and runs all tests under Mono, inside a virtual display for the WinForms
# parts. Ends with a line "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all WINDIR='C:\Windows'
if ! dotnet build GaldeLioHardware.sln -nologo -v q -clp:ErrorsOnly; then
  echo "0 passed, 1 failed (the build failed)"
  exit 1
fi
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
xvfb-run -a timeout 1200 mono "$runner" GaldeLioHardware.Tests/bin/Debug/net48/GaldeLioHardware.Tests.dll -noshadow -parallel none | tee /tmp/galdelio-tests.txt
summary=$(grep -E "Total: [0-9]+" /tmp/galdelio-tests.txt | tail -n 1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
if [ -z "$summary" ]; then total=0; errors=1; failed=0; skipped=0; fi
failed=$((failed + errors))
echo "$((total - failed - skipped)) passed, $failed failed"
[ "$failed" -eq 0 ]
