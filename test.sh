#!/usr/bin/env bash
# Builds both libraries, the stand-ins, the examples and the tests, then runs the tests under Xvfb and Mono.
# Ends with a line "N passed, N failed" and a non-zero status when any test fails.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
out=tests/bin/Release/net48
dotnet build tests/Tests.vbproj -c Release -nologo -v q || exit 1
dotnet build stubs/DbManager/DbManager.vbproj -c Release -nologo -v q -o "$out/dbmanager" || exit 1
dotnet build stubs/zip/zip.vbproj -c Release -nologo -v q -o "$out" || exit 1
dotnet build stubs/gunzip/gunzip.vbproj -c Release -nologo -v q -o "$out/gunzip-stub" || exit 1
mv -f "$out/gunzip-stub/gunzip.exe" "$out/gunzip-stub/gunzip"
for example in examples/BraviNoExample/BraviNoExample.vbproj examples/ChartExample/ChartExample.vbproj; do
  dotnet build "$example" -c Release -nologo -v q || exit 1
done
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
rm -f "$out/results.xml"
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" "$out/Tests.dll" -noshadow -xml "$out/results.xml" "$@"
status=$?
if [[ -f $out/results.xml ]]; then
  passed=$(grep -o 'passed="[0-9]*"' "$out/results.xml" | head -1 | tr -dc 0-9)
  failed=$(grep -o 'failed="[0-9]*"' "$out/results.xml" | head -1 | tr -dc 0-9)
  echo "${passed:-0} passed, ${failed:-0} failed"
fi
exit $status
