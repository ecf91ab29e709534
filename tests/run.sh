#!/usr/bin/env bash
# Builds the solution, runs every test assembly under Mono and prints "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build Security.sln -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
dlls=$(ls tests/*/bin/Debug/net48/*.Tests.dll)
rm -f tests/result.xml tests/result-log.txt
# Mono now and then hangs unloading the test domain of an assembly whose tests have all finished;
# such a run (and only such a run) is repeated once.
timeout 300 mono "$runner" $dlls -nologo -noshadow -xml tests/result.xml | tee tests/result-log.txt
if [ "${PIPESTATUS[0]}" -eq 124 ] && [ "$(grep -c "Starting:" tests/result-log.txt)" -eq "$(grep -c "Finished:" tests/result-log.txt)" ]; then
  echo "The runner hung between test assemblies; running the tests again"
  timeout 300 mono "$runner" $dlls -nologo -noshadow -xml tests/result.xml
fi
grep -so '<assembly [^>]*>' tests/result.xml | awk '
  { for (i = 1; i <= NF; i++) if (split($i, kv, "=") == 2) { gsub(/"/, "", kv[2]); n[kv[1]] += kv[2] } }
  END { p = n["passed"] + 0; f = n["failed"] + n["errors"]; printf "%d passed, %d failed\n", p, f; exit (f || !p) }'
