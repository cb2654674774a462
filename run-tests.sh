#!/usr/bin/env bash
# Builds everything and runs the tests, after start-servers.sh has installed and started what they
# need and the SQL Server stand-in has started in front of PostgreSQL.
set -euo pipefail
cd "$(dirname "$0")"
. ./start-servers.sh

dotnet build SelviRex.Modules.Database.sln

# The SQL Server stand-in, on port 14330
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll 14330 127.0.0.1 15432 > /tmp/sqlserver-standin.log 2>&1 &
standin=$!
trap 'kill $standin 2>/dev/null || true' EXIT
for attempt in $(seq 50); do (echo > /dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done

dotnet test SelviRex.Modules.Database.sln --no-build
