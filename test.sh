#!/usr/bin/env bash
# Builds everything, the stand-ins included, and runs the tests under Mono on a virtual display.
# Closes with the line "N passed, N failed"; exits non-zero on any failure.
set -uo pipefail
cd "$(dirname "$0")"
dotnet build tests/ElvoVik.Tests/ElvoVik.Tests.vbproj -nologo -v q || exit 1
dotnet build tests/CSharp.Tests/CSharp.Tests.csproj -nologo -v q || exit 1

packages=$(dotnet nuget locals global-packages --list | sed "s/^global-packages: //")
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
results=TestResults.xml
rm -f "$results"
MONO_IOMAP=all timeout 900 xvfb-run -a mono "$runner" \
    tests/CSharp.Tests/bin/Debug/net48/CSharp.Tests.dll \
    tests/ElvoVik.Tests/bin/Debug/net48/ElvoVik.Tests.dll \
    -parallel none -noappdomain -xml "$results"

sum() { grep -o '<assembly [^>]*>' "$results" 2>/dev/null | grep -o " $1=\"[0-9]*\"" | tr -dc '0-9\n' | awk '{ s += $1 } END { print s + 0 }'; }
passed=$(sum passed)
failed=$(( $(sum failed) + $(sum errors) ))
[ -s "$results" ] || failed=$(( failed + 1 ))
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
