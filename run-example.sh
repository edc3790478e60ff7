#!/usr/bin/env bash
# Runs the example against the stand-ins: MariaDB in .example/db (made on the first run with both
# schemas and example/example_data.sql), and the web-service stand-in on 127.0.0.1:18932, which
# keeps the payloads it accepts in .example/payloads. The database stays between runs; delete
# .example to start again.
source "$(dirname "$0")/scripts/stack.sh"
install_missing
cd "$ROOT"
build_all
mkdir -p .example
fresh=0; [ -d .example/db/mysql ] || fresh=1
trap 'kill ${SERVICE_PID:-} 2>/dev/null || true; stop_db' EXIT
start_db "$ROOT/.example/db" 3318
[ "$fresh" = 1 ] && db_sql "$DB_NAME" < example/example_data.sql
mono stubs/TRCloudService/bin/Debug/net48/TRCloudService.exe 18932 C001 example-key example-head .example/payloads &
SERVICE_PID=$!
sleep 2
mono example/bin/Debug/net48/Example.exe "$DB_CONN" "$ROOT/.example" "${1:-2}"
