#!/usr/bin/env bash
# Sets up the machine (setup.sh), builds every project and runs every test under Mono.
# Ends with the line "N passed, N failed".
set -u
cd "$(dirname "$0")"
./setup.sh || { echo "0 passed, 1 failed"; exit 1; }
if ! dotnet build WebMail.sln -c Debug -v q -nologo; then
	echo "0 passed, 1 failed"; exit 1
fi
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
dlls=$(ls tests/*/bin/Debug/net48/*.Tests.dll)
out=$(mktemp -d)
mono "$runner" $dlls -noColor -noappdomain -xml "$out/results.xml"
rc=$?
python3 - "$out/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
p = f = 0
try:
    for a in ET.parse(sys.argv[1]).getroot().iter('assembly'):
        p += int(a.get('passed', 0)); f += int(a.get('failed', 0)) + int(a.get('errors', 0))
except Exception:
    f += 1
print("%d passed, %d failed" % (p, f))
PY
rm -rf "$out"
exit $rc
