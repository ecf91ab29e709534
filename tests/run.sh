#!/usr/bin/env bash
# Builds the solution, runs every test assembly under Mono and prints "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build Security.sln -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
dlls=$(ls tests/*/bin/Debug/net48/*.Tests.dll)
rm -f tests/result.xml
mono "$runner" $dlls -nologo -noshadow -xml tests/result.xml
grep -o '<assembly [^>]*>' tests/result.xml | awk '
  { for (i = 1; i <= NF; i++) if (split($i, kv, "=") == 2) { gsub(/"/, "", kv[2]); n[kv[1]] += kv[2] } }
  END { p = n["passed"] + 0; f = n["failed"] + n["errors"]; printf "%d passed, %d failed\n", p, f; exit (f || !p) }'
