#!/usr/bin/env bash
# Builds the whole solution and runs the tests under Mono on a virtual X display (the tests open the
# program's windows); starts the RabbitMQ server the tests publish to.
set -euo pipefail
cd "$(dirname "$0")"
rabbitmqctl -q status >/dev/null 2>&1 || { rabbitmq-server -detached; sleep 5; rabbitmqctl -q await_startup --timeout 120 >/dev/null 2>&1 || true; }
log=$(mktemp)
xvfb-run -a dotnet test TelviZo.slnx -nologo 2>&1 | tee "$log"
grep -E "^(Passed|Failed)!" "$log" | sed -E 's/.*Failed: *([0-9]+), Passed: *([0-9]+).*/\2 passed, \1 failed/' | awk -F'[ ,]+' '{p+=$1; f+=$3} END {print p " passed, " f " failed"}'
