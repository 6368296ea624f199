#!/usr/bin/env bash
# Builds every part (Suite.slnx) and runs every test assembly under Mono with xunit's console
# runner. Needs an X display (run it under xvfb-run). Ends with the line "N passed, N failed" and
# exits non-zero when the build or a test fails.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Suite.slnx -nologo -v q -clp:ErrorsOnly || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
passed=0 failed=0
for assembly in */tests/bin/Debug/*.Tests.dll */tests/bin/Debug/*.Tests.exe; do
  [ -f "$assembly" ] || continue
  mono "$runner" "$assembly" -parallel none -noshadow -xml "$assembly.xml"
  summary=$(grep -o '<assembly [^>]*>' "$assembly.xml" 2>/dev/null)
  p=$(echo "$summary" | sed -n 's/.* passed="\([0-9]*\)".*/\1/p')
  f=$(echo "$summary" | sed -n 's/.* failed="\([0-9]*\)".*/\1/p')
  e=$(echo "$summary" | sed -n 's/.* errors="\([0-9]*\)".*/\1/p')
  [ -n "$p" ] || { echo "$assembly: no results"; f=1; e=0; p=0; }
  passed=$((passed + p)) failed=$((failed + f + ${e:-0}))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
