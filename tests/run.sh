#!/usr/bin/env bash
# Runs the tests under Mono and Xvfb, after laying out the stand-ins beside the test build
# (stubs/setup.sh: stand-in programs, LDAP directory), and ends with "N passed, N failed".
set -o pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
out="$root/tests/SYNEVEL.Tests/bin/Debug/net48"
dotnet build "$root/tests/SYNEVEL.Tests/SYNEVEL.Tests.vbproj" -nologo -v q || exit 1
SYNEVEL_APP="$out" SYNEVEL_PROGRAMS="$out/programs" bash "$root/stubs/setup.sh" || exit 1
export MONO_IOMAP=all
log=$(mktemp)
xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test "$root/tests/SYNEVEL.Tests/SYNEVEL.Tests.vbproj" --no-build --blame-hang-timeout 10m "$@" 2>&1 | tee "$log"
rc=$?
passed=$(grep -oE "Passed: +[0-9]+" "$log" | tail -1 | grep -oE "[0-9]+")
failed=$(grep -oE "Failed: +[0-9]+" "$log" | tail -1 | grep -oE "[0-9]+")
echo "tests: ${passed:-0} passed, ${failed:-0} failed"
exit $rc
