#!/usr/bin/env bash
# The README's test command: builds every project, starts the services on loopback (run/services.sh), makes a new
# data file BQDATA from sql/schema.sql, runs the xunit tests under Mono and prints "N passed, N failed".
set -u
top=$(cd "$(dirname "$0")" && pwd)
cd "$top"
export MONO_IOMAP=all
for p in stubs/SqlServer/SqlServer.vbproj 001_BQOWSWebService/src/BQOWSWebService.vbproj 002_WebSuite/src/WebSuite.vbproj tests/Tests.vbproj; do
  [ -f "$p" ] || continue
  dotnet build -nologo -v q "$p" >/tmp/bq-build.log 2>&1 || { cat /tmp/bq-build.log; echo "build of $p failed"; echo "0 passed, 1 failed"; exit 1; }
done
run/services.sh start || { echo "services did not start"; echo "0 passed, 1 failed"; exit 1; }
trap 'run/services.sh stop' EXIT
[ -x run/newdatafile.sh ] && run/newdatafile.sh BQDATA
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
mono "$runner" tests/bin/Tests.dll -noappdomain -parallel none -xml run/tmp/results.xml "$@"
rc=$?
python3 - run/tmp/results.xml <<'PY'
import sys, xml.etree.ElementTree as E
try:
    a = E.parse(sys.argv[1]).getroot().find('assembly')
    print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed, {a.get('skipped')} skipped")
except Exception:
    print("0 passed, 1 failed")
PY
exit $rc
