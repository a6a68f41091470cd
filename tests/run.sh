#!/usr/bin/env bash
# Builds the library, the example and the tests, then runs the tests under Mono in a virtual X
# display. Needs dotnet, mono-complete, xvfb, xauth, xdotool and gcc (see .ci/run).
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build -c Release example/SAFGridExample.vbproj -nologo -v q
dotnet build -c Release tests/SAFGridTests.vbproj -nologo -v q
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
xvfb-run -a -s "-screen 0 1024x768x24" mono "$runner" tests/bin/Release/net48/SAFGridTests.dll -noshadow -parallel none "$@"
