#!/bin/bash
# Builds everything, starts the two SQL Server stand-in instances the tests need (the program's
# database on 14330, the snapshot's master on 14331), runs the tests, stops the stand-ins.
cd "$(dirname "$0")/../.."
summary() { echo "$1 passed, $2 failed"; }
dotnet build stubs/SqlServer -c Release -v q -nologo || { summary 0 1; exit 1; }
dotnet build tests/GalaxyTRACK_Host.Tests -c Release -v q -nologo || { summary 0 1; exit 1; }
standin=stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll
pids=()
for port in 14330 14331; do
  dotnet $standin $port src/Database/GalaxyTRACK.sql > /tmp/sqlserver-standin-$port.log 2>&1 &
  pids+=($!)
done
trap 'kill ${pids[@]} 2>/dev/null' EXIT
for port in 14330 14331; do
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
dotnet test tests/GalaxyTRACK_Host.Tests -c Release --no-build -nologo 2>&1 | tee /tmp/galaxytrack-tests.log
rc=${PIPESTATUS[0]}
line=$(grep -E "Failed: +[0-9]+, Passed: +[0-9]+" /tmp/galaxytrack-tests.log | tail -1)
failed=$(echo "$line" | sed -E 's/.*Failed: +([0-9]+).*/\1/'); passed=$(echo "$line" | sed -E 's/.*Passed: +([0-9]+).*/\1/')
[ -z "$line" ] && { passed=0; failed=1; }
[ $rc -ne 0 ] && [ "$failed" = 0 ] && failed=1
summary "$passed" "$failed"
exit $rc
