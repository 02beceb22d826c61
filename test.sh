#!/usr/bin/env bash
# Builds the plug-in, the stand-ins and the tests, then runs every test under mono in a virtual display.
set -eu
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build tests/Tests.vbproj -nologo -v q -o tests/bin
dotnet build stubs/TdsServer/TdsServer.vbproj -nologo -v q -o stubs/TdsServer/bin
# The SQL Server stand-in for the SQL tests: on a free port of this machine, stopped when this script ends.
mono stubs/TdsServer/bin/TdsServer.exe 0 >tests/bin/tds.port &
tds=$!
trap 'kill $tds' EXIT
for i in $(seq 100); do [ -s tests/bin/tds.port ] && break; sleep 0.1; done
export TDS_STANDIN_PORT=$(head -1 tests/bin/tds.port)
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
xvfb-run -a mono "$runner" tests/bin/Tests.dll -noshadow -xml tests/bin/results.xml
