#!/bin/sh
# Builds the program, the stand-ins and the tests, then runs the tests under Mono from their run
# folder (on $DISPLAY, or under Xvfb when there is none). Tests marked Run=Alone get a process of
# their own.
set -e
cd "$(dirname "$0")"
dotnet build tests/SeoWebRanking.Tests/SeoWebRanking.Tests.vbproj -nologo -v q
cd tests/SeoWebRanking.Tests/bin/Debug/net48
runner="$(dotnet nuget locals global-packages -l | sed "s/^global-packages: //")xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
if [ -z "$DISPLAY" ]; then x="xvfb-run -a"; else x=""; fi
: > test.log
for part in -notrait -trait; do
  $x timeout 900 mono "$runner" SeoWebRanking.Tests.dll -parallel none -noappdomain $part Run=Alone "$@" | tee -a test.log
done
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' test.log |
  awk '{ t += $1; f += $2 + $3; s += $4 } END { print t - f - s " passed, " f " failed, " s " skipped"; exit (f > 0 || NR < 2) }'
