#!/bin/bash
# Builds the install folder and the tests, then runs the tests under a virtual X display.
# Ends with the line "N passed, N failed".
set -e
cd "$(dirname "$0")"
./build.sh
dotnet build tests/SolveFen.Tests/SolveFen.Tests.vbproj -c Release -nologo -v q
RUNNER=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe
RESULTS=$(mktemp)
status=0
# The tests run in the runner's own app domain: Mono's unloading of a test domain at the end can
# abort its timer thread and leave the runner spinning.
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1024x768x24" \
    mono "$RUNNER" tests/SolveFen.Tests/bin/Release/net48/SolveFen.Tests.dll -noshadow -appdomains denied -xml "$RESULTS" || status=$?
passed=$(grep -o 'passed="[0-9]*"' "$RESULTS" | head -1 | grep -o '[0-9]*' || echo 0)
failed=$(grep -o 'failed="[0-9]*"' "$RESULTS" | head -1 | grep -o '[0-9]*' || echo 0)
rm -f "$RESULTS"
echo "$passed passed, $failed failed"
exit $status
