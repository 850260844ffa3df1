#!/usr/bin/env bash
# Runs the tests under Mono and Xvfb, with the LDAP directory of stubs/ldap, and ends with the line
# "N passed, N failed".
set -o pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
bash "$root/stubs/ldap/start-ldap.sh" || exit 1
export MONO_IOMAP=all
out=$(mktemp)
xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test "$root/tests/SYNEVEL.Tests/SYNEVEL.Tests.vbproj" "$@" 2>&1 | tee "$out"
rc=$?
passed=$(grep -oE "Passed: +[0-9]+" "$out" | tail -1 | grep -oE "[0-9]+")
failed=$(grep -oE "Failed: +[0-9]+" "$out" | tail -1 | grep -oE "[0-9]+")
echo "tests: ${passed:-0} passed, ${failed:-0} failed"
exit $rc
