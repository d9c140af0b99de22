#!/usr/bin/env bash
# Starts the stand-ins on 127.0.0.1 with fresh databases built from the scripts: the SQL Server
# stand-in (login sa) with IxvadorAssets, SMS and msdb, and the SystemService and EmployeeData web
# services. Runs until stopped (Ctrl-C). Ports, password and data folder can be set in the
# environment.
set -euo pipefail
cd "$(dirname "$0")/.."
SQL_PORT=${SQL_PORT:-1433}
WEB_PORT=${WEB_PORT:-8080}
SA_PASSWORD=${SA_PASSWORD:-ZenleVio-Pa55}
DATA=${DATA:-/tmp/zenlevio-data}
export MONO_IOMAP=all
dotnet build stubs/SqlServer -nologo -v q
dotnet build stubs/WebServices -nologo -v q
rm -rf "$DATA"
trap 'kill $(jobs -p) 2>/dev/null' EXIT
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe --port "$SQL_PORT" --data "$DATA" --password "$SA_PASSWORD" \
  --script IxvadorAssets=src/Database/IxvadorAssets.sql --script SMS=stubs/SMS/SMS.sql --script msdb=src/Database/Packages.sql &
sql_pid=$!
until (exec 3<>/dev/tcp/127.0.0.1/"$SQL_PORT") 2>/dev/null; do kill -0 "$sql_pid"; sleep 1; done
mono stubs/WebServices/bin/Debug/net48/WebServices.exe --port "$WEB_PORT" \
  --connection "Data Source=127.0.0.1,$SQL_PORT;Initial Catalog=IxvadorAssets;User ID=sa;Password=$SA_PASSWORD" &
wait
