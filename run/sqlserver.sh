#!/usr/bin/env bash
# Starts the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:1433 in the background; its data
# lives in stubs/SqlServer/data, and a missing database is created from IxneNix/sql/schema.sql.
# run/sqlserver.sh stop ends it; run/sqlserver.sh reset starts it on a fresh database.
cd "$(dirname "$0")/.."
mkdir -p run/.state
if [ -f run/.state/sqlserver.pid ]; then kill "$(cat run/.state/sqlserver.pid)" 2>/dev/null; rm -f run/.state/sqlserver.pid; sleep 1; fi
[ "$1" = stop ] && exit 0
[ "$1" = reset ] && rm -rf stubs/SqlServer/data
dotnet build stubs/SqlServer -c Release -v q -nologo >run/.state/sqlserver-build.log || { cat run/.state/sqlserver-build.log; exit 1; }
nohup dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll --port 1433 >run/.state/sqlserver.log 2>&1 &
echo $! > run/.state/sqlserver.pid
for i in $(seq 120); do (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 1; done
echo "SQL Server stand-in: 127.0.0.1:1433"
