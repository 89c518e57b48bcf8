#!/usr/bin/env bash
# Builds every project, starts PostgreSQL and the SQL Server replacement when they are not running, then
#   ./run.sh test   runs all tests under Xvfb
#   ./run.sh        starts the program against the stand-ins
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build JKImportDorreLor4.slnx -c Release -nologo -v q -clp:ErrorsOnly
bash stubs/SqlServer/start.sh
if [ "${1:-}" = test ]; then
  set +e
  xvfb-run -a -s "-screen 0 1280x1024x24" mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
    tests/bin/Release/net48/Tests.dll -parallel none -noappdomain | tee /tmp/jk_testy.log
  rc=${PIPESTATUS[0]}
  set -e
  sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/p' /tmp/jk_testy.log |
    awk '{print "tests: " $1-$2-$3-$4 " passed, " $2+$3 " failed, " $4 " skipped"}'
  exit $rc
fi
mono src/bin/Release/net48/JKImportDorreLor4.exe
