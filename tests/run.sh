#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, then runs the tests under Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
for p in src/SellaVex.vbproj stubs/*/*.vbproj tests/SellaVex.Tests.vbproj; do
  dotnet build "$p" -nologo -v q -clp:ErrorsOnly | grep -v "^$\|Time Elapsed\|Build succeeded\|Warning(s)\|0 Error(s)" || true
done
out=tests/bin/Debug
cp -r ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/. "$out/"
export MONO_IOMAP=all TZ=Asia/Bangkok
set +e
(cd "$out" && timeout 1500 xvfb-run -a mono xunit.console.exe SellaVex.Tests.dll -parallel none -noshadow) | tee "$out/tests.log"
rc=${PIPESTATUS[0]}
set -e
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$out/tests.log" |
  awk '{t+=$1; e+=$2; f+=$3; s+=$4} END {print t-f-e-s " passed, " f+e " failed, " s " skipped"}'
exit $rc
