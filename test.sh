#!/bin/bash
# Restores, builds and runs every test under Mono, with settings and data files kept in a
# folder of the test run's own.
set -e
cd "$(dirname "$0")"
dotnet build tests/Tests.vbproj -nologo -v q -clp:ErrorsOnly
export HOME="$PWD/tests/bin/home" UserProfile="$PWD/tests/bin/home" MONO_IOMAP=all
rm -rf "$HOME" && mkdir -p "$HOME/Documents"
status=0
xvfb-run -a mono tests/bin/Debug/xunit.console.exe tests/bin/Debug/Tests.dll -noshadow -xml tests/bin/results.xml "$@" || status=$?
grep -o '<assembly [^>]*' tests/bin/results.xml | sed -E 's/.* passed="([0-9]+)" failed="([0-9]+)" skipped="([0-9]+)".*/\1 passed, \2 failed, \3 skipped/'
exit $status
