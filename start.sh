#!/usr/bin/env bash
# Starts the program (TelviZoAsincrono) under X with the stand-ins it needs: the SQL Server stand-in
# on 127.0.0.1:14330 (each new database gets schema.sql and the demo data of demo.sql: user admin,
# password admin), Debian's RabbitMQ server, the central API stand-in on 127.0.0.1:18080.
# Builds first. Without a DISPLAY it runs on a virtual one (xvfb-run).
set -euo pipefail
cd "$(dirname "$0")"
SCHEMA=002_TelviZoDataAccess/schema.sql
DATA=${TELVIZO_DATA:-$PWD/.datos}
dotnet build TelviZo.slnx -nologo -v q
mkdir -p "$DATA"
rabbitmqctl -q status >/dev/null 2>&1 || { rabbitmq-server -detached; sleep 5; rabbitmqctl -q await_startup --timeout 120 >/dev/null 2>&1 || true; }
cat "$SCHEMA" 002_TelviZoDataAccess/demo.sql > "$DATA/esquema.sql"
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 "$DATA/sqlserver" "$DATA/esquema.sql" & SQL=$!
mono stubs/ApiCentral/bin/Debug/net48/ApiCentral.exe 18080 "$DATA/apicentral" & API=$!
trap 'kill $SQL $API 2>/dev/null || true' EXIT
sleep 2
cd 001_TelviZoAsincrono/src/bin/Debug/net48
if [ -n "${DISPLAY:-}" ]; then mono TelviZoAsincrono.exe; else xvfb-run -a mono TelviZoAsincrono.exe; fi
