#!/usr/bin/env bash
# Builds the plug-in, the stand-ins and the tests, then runs every test under mono in a virtual display.
set -eu
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build tests/Tests.vbproj -nologo -v q -o tests/bin
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
xvfb-run -a mono "$runner" tests/bin/Tests.dll -noshadow -xml tests/bin/results.xml
