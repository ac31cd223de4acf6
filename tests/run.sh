#!/usr/bin/env bash
# Builds the program and its tests, starts the stand-ins (stubs/up.sh) and runs the tests under
# Mono and Xvfb. Closes with "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
bash stubs/up.sh || exit 1
dotnet build -nologo -v q tests >/dev/null || { dotnet build -nologo -v q tests | grep -E "error" ; exit 1; }
OUT=tests/bin/Debug/net48
cp "$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"xunit.runner.console/2.9.3/tools/net48/* $OUT/
MONO_IOMAP=all xvfb-run -a mono $OUT/xunit.console.exe $OUT/CalbeNor.Tests.dll -noshadow -xml $OUT/results.xml "$@"
rc=$?
grep -o '<assembly [^>]*' $OUT/results.xml | sed -E 's/.* passed="([0-9]+)" failed="([0-9]+)".*/\1 passed, \2 failed/'
exit $rc
