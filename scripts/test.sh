#!/usr/bin/env bash
# The whole test run on a clean checkout: installs what is missing, builds, makes the database
# anew, starts the site, runs the tests in tests/ against it and stops what it started.
set -uo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
trap 'bash "$top/scripts/stop.sh"' EXIT
bash "$top/scripts/start.sh" --fresh || exit 1
dotnet build "$top/tests/Tests.vbproj" -nologo -v quiet || exit 1
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" "$top/tests/bin/Tests.dll" | tee "$top/run/tests.log"
status=${PIPESTATUS[0]}
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$top/run/tests.log" |
    { read -r total errors failed skipped && echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"; }
exit "$status"
