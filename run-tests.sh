#!/usr/bin/env bash
# Builds src/, stubs/, example/ and tests/, and runs the xunit tests under Mono against a
# temporary MariaDB and the web-service stand-in. Exits non-zero when a test fails.
source "$(dirname "$0")/scripts/stack.sh"
install_missing
cd "$ROOT"
build_all
DATA="$(mktemp -d)"
trap 'stop_db; rm -rf "$DATA"' EXIT
start_db "$DATA/db" 3317
export TRCLOUD_TEST_DB="$DB_CONN"
PACKAGES="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
mono "$PACKAGES/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Debug/net48/Tests.dll -parallel none
