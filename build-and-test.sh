#!/usr/bin/env bash
# Builds the library, its stand-ins, the example and the tests, then runs all tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/TORTERIO.XMLStructure.Tests.vbproj -nologo -v q
dotnet build example/Example.vbproj -nologo -v q
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net481/xunit.console.exe)
MONO_IOMAP=all xvfb-run -a mono "$runner" tests/bin/Debug/net48/TORTERIO.XMLStructure.Tests.dll -noshadow -parallel none "$@"
