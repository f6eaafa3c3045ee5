#!/usr/bin/env bash
# Starts the web site: fastcgi-mono-server4 on 127.0.0.1:9000 behind nginx on http://127.0.0.1:8080/
# (run/site.sh stop ends both). Needs the build (./test.sh or dotnet build IxneNix.slnx) and the
# SQL Server stand-in (run/sqlserver.sh).
cd "$(dirname "$0")/.."
mkdir -p run/.state
if [ -f run/.state/nginx.pid ]; then nginx -p "$PWD/" -c run/nginx.conf -s stop 2>/dev/null; fi
if [ -f run/.state/fastcgi.pid ]; then kill "$(cat run/.state/fastcgi.pid)" 2>/dev/null; rm -f run/.state/fastcgi.pid; fi
[ "$1" = stop ] && exit 0
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$PWD/002_IxneNix" /socket=tcp:127.0.0.1:9000 \
    >run/.state/fastcgi.log 2>&1 &
echo $! > run/.state/fastcgi.pid
nginx -p "$PWD/" -c run/nginx.conf
for i in $(seq 90); do [ "$(curl -s -o /dev/null -w "%{http_code}" http://127.0.0.1:8080/about.aspx)" = 200 ] && break; sleep 1; done
echo "site: http://127.0.0.1:8080/"
