#!/usr/bin/env bash
# Builds every project, starts the stand-ins (stubs/start.sh) and runs all test assemblies under Mono.
# Ends with the line "N passed, N failed"; exits non-zero when a build or a test fails.
set -uo pipefail
cd "$(dirname "$0")"
export LANG=en_US.UTF-8   # the US English culture the README tells users to run under
dotnet build All.sln -c Release -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
[ -f stubs/start.sh ] && { bash stubs/start.sh || { echo "0 passed, 1 failed"; exit 1; }; }
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
mkdir -p tests/results
rc=0
for dll in tests/*/bin/Release/net48/*.Tests.dll; do
  name=$(basename "$dll" .dll)
  timeout 900 xvfb-run -a mono "$runner" "$dll" -parallel none -noshadow -xml "tests/results/$name.xml" || rc=1
done
python3 - tests/results/*.xml <<'PY'
import sys, xml.etree.ElementTree as ET
p = f = 0
for x in sys.argv[1:]:
    for a in ET.parse(x).getroot().iter('assembly'):
        p += int(a.get('passed', 0)); f += int(a.get('failed', 0)) + int(a.get('errors', 0))
print(f"{p} passed, {f} failed")
PY
exit $rc
