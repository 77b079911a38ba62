#!/bin/bash
# Starts the SQL Server stand-in and the service in the foreground. The stand-in runs twice: the
# program's database on 127.0.0.1:14330 (the schema, then the SQL files given as arguments) and the
# table snapshot's master on 14331 (the schema, then the files in $MASTER_SQL). Ctrl-C, or
# kill $(cat /tmp/GalaxyTRACK_Host.lock), stops the service; the stand-ins stop with this script.
cd "$(dirname "$0")"
dotnet build stubs/SqlServer -c Release -v q -nologo && dotnet build src/App.vbproj -c Release -v q -nologo || exit 1
standin=stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll
dotnet $standin 14330 src/Database/GalaxyTRACK.sql "$@" & local=$!
dotnet $standin 14331 src/Database/GalaxyTRACK.sql ${MASTER_SQL:-} & master=$!
trap 'kill $local $master 2>/dev/null' EXIT
for port in 14330 14331; do
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
rm -f /tmp/GalaxyTRACK_Host.lock
mono-service --debug -d:src/bin/Release/net48 -l:/tmp/GalaxyTRACK_Host.lock GalaxyTRACK_Host.exe
