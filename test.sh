#!/usr/bin/env bash
# Builds every part and runs every test under Mono: ./test.sh
# The services the tests talk to (the site with its stand-ins, the mail servers) are started when
# they aren't running, and stopped again afterwards if this script started them.
set -e
cd "$(dirname "$0")"
dotnet build IxneNix.slnx -nologo -v q -nodeReuse:false -p:UseSharedCompilation=false
started=""
up() { (echo > /dev/tcp/127.0.0.1/$1) 2>/dev/null; }
up 1433 || { run/sqlserver.sh; started="$started sqlserver"; }
up 8080 || { run/site.sh; started="$started site"; }
{ up 110 && up 25; } || { run/mail.sh; started="$started mail"; }
# the services themselves stay stopped: the mail tests run their cycles
run/services.sh config
# the runner runs beside the tests, in their AppDomain and with their settings: Mono can hang
# unloading a test AppDomain whose timers are still scheduled
out=tests/IxneNix.Tests/bin/Debug/net48
cp ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.{console.exe,runner.utility.net452.dll,runner.reporters.net452.dll} $out/
cp $out/IxneNix.Tests.dll.config $out/xunit.console.exe.config
set +e
MONO_IOMAP=all timeout 1500 mono $out/xunit.console.exe $out/IxneNix.Tests.dll -noshadow -noappdomain -xml tests/results.xml
status=$?
for s in $started; do run/$s.sh stop; done
python3 - <<'PY'
import xml.etree.ElementTree as T
a = T.parse('tests/results.xml').getroot().find('assembly')
print(f"tests: {a.get('passed')} passed, {int(a.get('failed')) + int(a.get('errors') or 0)} failed, {a.get('skipped')} skipped")
PY
exit $status
