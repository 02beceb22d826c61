#!/usr/bin/env bash
# Builds the example host program and runs it: it loads the plug-in into the stand-in application.
set -eu
cd "$(dirname "$0")"
dotnet build example/Example.vbproj -nologo -v q -o example/bin
MONO_IOMAP=all xvfb-run -a mono example/bin/Example.exe
