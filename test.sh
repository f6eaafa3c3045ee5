#!/usr/bin/env bash
# Builds every part and runs every test under Mono: ./test.sh
set -e
cd "$(dirname "$0")"
dotnet build IxneNix.slnx -nologo -v q
# the services the tests talk to, started when they aren't running
(echo > /dev/tcp/127.0.0.1/8080) 2>/dev/null || run/site.sh
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
set +e
mono "$runner" tests/IxneNix.Tests/bin/Debug/net48/IxneNix.Tests.dll -noshadow -xml tests/results.xml
status=$?
python3 - <<'PY'
import xml.etree.ElementTree as T
a = T.parse('tests/results.xml').getroot().find('assembly')
print(f"tests: {a.get('passed')} passed, {int(a.get('failed')) + int(a.get('errors') or 0)} failed, {a.get('skipped')} skipped")
PY
exit $status
