#!/usr/bin/env bash
# Builds every part and runs all tests under Mono; ends with one line "N passed, N failed".
set -u
cd "$(dirname "$0")"
dotnet build Reporting.slnx -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: *//')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all
log=$(mktemp)
xvfb-run -a mono "$runner" */tests/bin/Debug/net48/*.Tests.dll -noshadow -parallel none 2>&1 | tee "$log"
read -r total failed < <(grep -oE 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' "$log" |
  awk -F'[:,] *' '{t += $2; f += $4 + $6; s += $8} END {print t - s, f}')
rm -f "$log"
[ -n "${total:-}" ] || { echo "0 passed, 1 failed"; exit 1; }
echo "$((total - failed)) passed, $failed failed"
[ "$failed" -eq 0 ]
