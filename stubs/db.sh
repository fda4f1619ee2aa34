#!/usr/bin/env bash
# Stand-in for the Warehouse Pro SQL Server: starts Debian's MariaDB as root on 127.0.0.1:3306 with its own data
# folder (lower_case_table_names=1), then creates the database warehousepro afresh from stubs/schema.sql and the
# user whpro/whpro. Safe to run again: a running server is reused and the database is loaded anew.
# Usage: stubs/db.sh [datadir]   (default /tmp/uc-mariadb; UC_DB_DIR also sets it)
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
D="${1:-${UC_DB_DIR:-/tmp/uc-mariadb}}"
SOCK="$D/mysqld.sock"

if ! command -v mariadbd >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi

sql() { mariadb --protocol=socket --socket="$SOCK" -uroot "$@"; }

if ! sql -e 'SELECT 1' >/dev/null 2>&1; then
  if [ ! -d "$D/mysql" ]; then
    mkdir -p "$D"
    mariadb-install-db --user=root --datadir="$D" --lower-case-table-names=1 --auth-root-authentication-method=socket >"$D/install.log" 2>&1
  fi
  nohup mariadbd --user=root --datadir="$D" --bind-address=127.0.0.1 --port=3306 --lower-case-table-names=1 \
    --socket="$SOCK" --pid-file="$D/mariadbd.pid" --log-error="$D/error.log" >/dev/null 2>&1 &
  for _ in $(seq 1 60); do
    sql -e 'SELECT 1' >/dev/null 2>&1 && break
    sleep 0.5
  done
  sql -e 'SELECT 1' >/dev/null || { echo "MariaDB did not start; see $D/error.log" >&2; exit 1; }
fi

sql <<'SQL'
DROP DATABASE IF EXISTS warehousepro;
CREATE DATABASE warehousepro CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE USER IF NOT EXISTS 'whpro'@'127.0.0.1' IDENTIFIED BY 'whpro';
CREATE USER IF NOT EXISTS 'whpro'@'localhost' IDENTIFIED BY 'whpro';
GRANT ALL PRIVILEGES ON warehousepro.* TO 'whpro'@'127.0.0.1';
GRANT ALL PRIVILEGES ON warehousepro.* TO 'whpro'@'localhost';
FLUSH PRIVILEGES;
SQL
sql --default-character-set=utf8mb4 warehousepro < "$here/schema.sql"
echo "MariaDB ready on 127.0.0.1:3306, database warehousepro (user whpro/whpro), data in $D"
