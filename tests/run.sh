#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, then runs the tests under Mono with a display
# and ends with the line "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
dotnet build tests/Tests.vbproj -nologo -v q || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
results=$(mktemp)
MONO_IOMAP=all xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -parallel none -xml "$results"
status=$?
passed=$(grep -o ' passed="[0-9]*"' "$results" | head -1 | tr -dc 0-9)
failed=$(grep -o ' failed="[0-9]*"' "$results" | head -1 | tr -dc 0-9)
rm -f "$results"
echo "${passed:-0} passed, ${failed:-0} failed"
[ "$status" = 0 ] && [ -n "$passed" ] && [ "${failed:-1}" = 0 ]
