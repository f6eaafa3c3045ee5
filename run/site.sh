#!/usr/bin/env bash
# Starts the web site: fastcgi-mono-server4 on 127.0.0.1:9000 behind nginx on http://127.0.0.1:8080/,
# with what it needs from stubs/: the SQL Server stand-in (run/sqlserver.sh, started when it isn't
# running) and the upgrade-service stand-in on 127.0.0.1:8081. run/site.sh stop ends the site.
# Needs the build: dotnet build IxneNix.slnx (./test.sh builds too).
cd "$(dirname "$0")/.."
mkdir -p run/.state
if [ -f run/.state/upgrades.pid ]; then kill "$(cat run/.state/upgrades.pid)" 2>/dev/null; rm -f run/.state/upgrades.pid; fi
if [ -f run/.state/nginx.pid ]; then nginx -p "$PWD/" -c run/nginx.conf -s stop 2>/dev/null; fi
if [ -f run/.state/fastcgi.pid ]; then kill "$(cat run/.state/fastcgi.pid)" 2>/dev/null; rm -f run/.state/fastcgi.pid; fi
[ "$1" = stop ] && exit 0
(echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null || run/sqlserver.sh
nohup mono stubs/ProductUpgrades/bin/Debug/net48/ProductUpgrades.exe http://127.0.0.1:8081/ >run/.state/upgrades.log 2>&1 &
echo $! > run/.state/upgrades.pid
cp /usr/lib/mono/4.5/fastcgi-mono-server4.exe run/.state/ && cp run/fastcgi-mono-server4.exe.config run/.state/
MONO_IOMAP=all nohup mono run/.state/fastcgi-mono-server4.exe /applications=/:"$PWD/IxneNix" /socket=tcp:127.0.0.1:9000 \
    >run/.state/fastcgi.log 2>&1 &
echo $! > run/.state/fastcgi.pid
nginx -p "$PWD/" -c run/nginx.conf </dev/null >run/.state/nginx-start.log 2>&1
for i in $(seq 90); do [ "$(curl -s -o /dev/null -w "%{http_code}" http://127.0.0.1:8080/about.aspx)" = 200 ] && break; sleep 1; done
echo "site: http://127.0.0.1:8080/"
