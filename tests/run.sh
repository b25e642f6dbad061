#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build src/WindowsApplication1.vbproj
dotnet build tests/WindowsApplication1.Tests.vbproj -o tests/out
xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/out/WindowsApplication1.Tests.dll
