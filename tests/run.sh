#!/usr/bin/env bash
# Builds the program and its tests, runs every test under mono (inside Xvfb, for the forms) and
# ends with the line "N passed, N failed". Exits non-zero when the build or any test fails.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/Tests.vbproj -nologo -v q -clp:ErrorsOnly
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export MONO_IOMAP=all
set +e
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow -parallel none -xml tests/bin/results.xml
rc=$?
set -e
python3 - <<'PY'
import xml.etree.ElementTree as ET
try:
    a = ET.parse('tests/bin/results.xml').getroot().findall('assembly')
except Exception:
    a = []
p = sum(int(x.get('passed', 0)) for x in a)
f = sum(int(x.get('failed', 0)) + int(x.get('errors', 0)) for x in a)
print(f'{p} passed, {f} failed')
PY
exit $rc
