#!/bin/bash
# Builds everything and runs all tests under Mono (a virtual display for the screen captures).
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build tests/TORTERIOCBox.Tests.vbproj -nologo -v q
dotnet build example/CBoxStart.vbproj -nologo -v q
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
log="$(mktemp)"
xvfb-run -a mono "$runner" tests/bin/Debug/net48/TORTERIOCBox.Tests.dll -noshadow | tee "$log"
# The plain closing line: N passed, N failed.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log" |
    awk '{ printf "tests: %d passed, %d failed, %d skipped\n", $1 - $2 - $3 - $4, $2 + $3, $4 }'
