#!/bin/bash
# Builds everything and runs all tests under Mono (a virtual display for the screen captures).
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build tests/TORTERIOCBox.Tests.vbproj -nologo -v q
dotnet build example/CBoxStart.vbproj -nologo -v q
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
xvfb-run -a mono "$runner" tests/bin/Debug/net48/TORTERIOCBox.Tests.dll -noshadow
