# Sourced by run-tests.sh and run-example.sh: installs what is missing, builds, and starts or stops
# MariaDB on a socket and a loopback port with the stand-in and library schemas.
set -euo pipefail
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
DB_USER=trcloud
DB_PASS=trcloud
DB_NAME=pos

install_missing() {
  local need=""
  command -v mono >/dev/null || need="$need mono-complete"
  command -v mariadbd >/dev/null || need="$need mariadb-server"
  if [ -n "$need" ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $need
  fi
}

build_all() {
  for proj in tests/Tests.vbproj example/Example.vbproj stubs/TRCloudService/TRCloudService.vbproj; do
    dotnet build "$ROOT/$proj" -nologo -v q
  done
}

# start_db DATADIR PORT: starts mariadbd, and on a new datadir makes the database, its user and
# both schemas. Sets DB_CONN to a MySql.Data connection string.
start_db() {
  DB_DIR="$1"; DB_PORT="$2"
  local fresh=0
  if [ ! -d "$DB_DIR/mysql" ]; then
    mkdir -p "$DB_DIR"
    mariadb-install-db --user=root --datadir="$DB_DIR" --auth-root-authentication-method=socket >"$DB_DIR.install.log" 2>&1
    fresh=1
  fi
  mariadbd --user=root --datadir="$DB_DIR" --socket="$DB_DIR/mysqld.sock" --port="$DB_PORT" \
    --bind-address=127.0.0.1 --pid-file="$DB_DIR/mysqld.pid" --log-error="$DB_DIR/error.log" &
  DB_PID=$!
  for _ in $(seq 1 60); do
    mariadb-admin --socket="$DB_DIR/mysqld.sock" -uroot ping >/dev/null 2>&1 && break
    sleep 1
  done
  if [ "$fresh" = 1 ]; then
    db_sql -e "CREATE DATABASE $DB_NAME; CREATE USER '$DB_USER'@'127.0.0.1' IDENTIFIED BY '$DB_PASS';
               GRANT ALL ON $DB_NAME.* TO '$DB_USER'@'127.0.0.1';"
    db_sql "$DB_NAME" < "$ROOT/stubs/pos_schema.sql"
    db_sql "$DB_NAME" < "$ROOT/src/ExportDataToTRCloud_Schema.sql"
  fi
  DB_CONN="Server=127.0.0.1;Port=$DB_PORT;Database=$DB_NAME;Uid=$DB_USER;Pwd=$DB_PASS;SslMode=None;"
}

# db_sql ARGS...: the mariadb client as root on the server's socket.
db_sql() { mariadb --socket="$DB_DIR/mysqld.sock" -uroot "$@"; }

stop_db() {
  if [ -n "${DB_PID:-}" ]; then
    kill "$DB_PID" 2>/dev/null || true
    wait "$DB_PID" 2>/dev/null || true
  fi
}
