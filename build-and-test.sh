#!/usr/bin/env bash
# Builds the library, its stand-ins, the example and the tests, then runs all tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/TORTERIO.XMLStructure.Tests.vbproj -nologo -v q
dotnet build example/Example.vbproj -nologo -v q
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net481/xunit.console.exe)
out=$(mktemp)
status=0
MONO_IOMAP=all xvfb-run -a mono "$runner" tests/bin/Debug/net48/TORTERIO.XMLStructure.Tests.dll -noshadow -parallel none "$@" | tee "$out" || status=$?
# The summary as one plain line: N passed, N failed.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$out" | tail -1 |
  while read -r total errors failed skipped; do echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"; done
rm -f "$out"
exit $status
