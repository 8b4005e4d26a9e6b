#!/usr/bin/env bash
# Builds everything (src, stubs, tests, the SQL Server stand-in), starts the program, runs the tests against it, stops it.
# Prints "N passed, N failed" last.
set -u
ROOT=$(cd "$(dirname "$0")" && pwd)
cd "$ROOT"
export MONO_IOMAP=all
dotnet build tests/draraVel.Tests/draraVel.Tests.vbproj -nologo -v:q || exit 1
if [ -f stubs/SqlServer/SqlServer.vbproj ]; then dotnet build stubs/SqlServer/SqlServer.vbproj -c Release -nologo -v:q || exit 1; fi
rm -f .run/draraVel.db   # a new database from src/App_Data for every test run
./start.sh --detach || exit 1
RUNNER=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
mono "$RUNNER" tests/draraVel.Tests/bin/Debug/net48/draraVel.Tests.dll -xml .run/tests.xml -parallel none -noappdomain "$@"   # -noappdomain: unloading the test domain can hang Mono at exit
rc=$?
./start.sh stop
python3 - <<'PY'
import xml.etree.ElementTree as E
a = E.parse('.run/tests.xml').getroot().find('assembly')
t, f, e = int(a.get('total')), int(a.get('failed')), int(a.get('errors') or 0)
print(f"{t - f - int(a.get('skipped'))} passed, {f + e} failed")
PY
exit $rc
