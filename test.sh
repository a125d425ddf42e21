#!/bin/sh
# Builds TEDEF, starts it (./start.sh), runs the tests against it and stops it again.
set -e
cd "$(dirname "$0")"
./build.sh
trap './start.sh stop' EXIT
./start.sh
MONO_IOMAP=all dotnet test tests/TEDEF.Tests/TEDEF.Tests.vbproj --no-build
