#!/usr/bin/env bash
# Stand-in for SQL Server: installs (if missing) and starts a private MariaDB server on 127.0.0.1,
# then recreates the database "sytavan" and loads ../src/db/*.sql into it, in name order.
# Settings: SYTAVAN_DB_DIR (default /tmp/sytavan-mariadb), SYTAVAN_DB_PORT (default 3307).
set -euo pipefail
export PATH="$PATH:/usr/sbin:/sbin"

DATA_DIR="${SYTAVAN_DB_DIR:-/tmp/sytavan-mariadb}"
PORT="${SYTAVAN_DB_PORT:-3307}"
SOCK="$DATA_DIR/mariadb.sock"
LOG="$DATA_DIR/mariadb.log"
SQL_DIR="$(cd "$(dirname "$0")" && pwd)/../src/db"
OS_USER="$(id -un)"

die() { echo "start-db.sh: $*" >&2; exit 1; }

# 1. Install the server if it is missing.
if ! command -v mariadbd >/dev/null && ! command -v mysqld >/dev/null; then
    export DEBIAN_FRONTEND=noninteractive
    apt-get update
    apt-get install -y mariadb-server mariadb-client
fi
SERVER="$(command -v mariadbd || command -v mysqld)"
ADMIN="$(command -v mariadb-admin || command -v mysqladmin)"
CLIENT="$(command -v mariadb || command -v mysql)"
sql() { "$CLIENT" --no-defaults --protocol=socket -S "$SOCK" -u "$OS_USER" --default-character-set=utf8mb4 "$@"; }
alive() { "$ADMIN" --no-defaults --protocol=socket -S "$SOCK" -u "$OS_USER" ping >/dev/null 2>&1; }

# 2. Start it, unless ours is already answering.
if alive; then
    echo "MariaDB already running in $DATA_DIR"
else
    if "$ADMIN" --no-defaults --protocol=tcp -h 127.0.0.1 -P "$PORT" --connect-timeout=2 ping >/dev/null 2>&1; then
        die "port $PORT already has a server that is not the one in $DATA_DIR; set SYTAVAN_DB_PORT or SYTAVAN_DB_DIR"
    fi
    mkdir -p "$DATA_DIR"
    if [ ! -d "$DATA_DIR/mysql" ]; then
        echo "Initialising $DATA_DIR"
        mariadb-install-db --no-defaults --user="$OS_USER" --datadir="$DATA_DIR" \
            --auth-root-authentication-method=socket --skip-test-db \
            --lower-case-table-names=1 >"$DATA_DIR/install.log" 2>&1 \
            || { cat "$DATA_DIR/install.log" >&2; die "mariadb-install-db failed"; }
    fi
    nohup "$SERVER" --no-defaults --user="$OS_USER" --datadir="$DATA_DIR" \
        --socket="$SOCK" --pid-file="$DATA_DIR/mariadb.pid" --log-error="$LOG" \
        --port="$PORT" --bind-address=127.0.0.1 --skip-name-resolve \
        --lower-case-table-names=1 \
        --sql-mode=NO_BACKSLASH_ESCAPES,STRICT_TRANS_TABLES,NO_ZERO_IN_DATE,ERROR_FOR_DIVISION_BY_ZERO,NO_ENGINE_SUBSTITUTION \
        --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
        --skip-log-bin >>"$LOG" 2>&1 </dev/null &
    pid=$!
    for _ in $(seq 60); do
        alive && break
        kill -0 "$pid" 2>/dev/null || { tail -n 30 "$LOG" >&2; die "mariadbd exited; see $LOG"; }
        sleep 1
    done
    alive || { tail -n 30 "$LOG" >&2; die "mariadbd did not answer within 60 s; see $LOG"; }
fi

# 3. Fresh database, the application's user, and the schema files.
sql <<'SQL'
DROP DATABASE IF EXISTS sytavan;
CREATE DATABASE sytavan CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'sytavan'@'127.0.0.1' IDENTIFIED BY 'sytavan';
CREATE USER IF NOT EXISTS 'sytavan'@'localhost' IDENTIFIED BY 'sytavan';
GRANT ALL ON sytavan.* TO 'sytavan'@'127.0.0.1', 'sytavan'@'localhost';
GRANT ALL ON `sytavan%`.* TO 'sytavan'@'127.0.0.1', 'sytavan'@'localhost';
FLUSH PRIVILEGES;
SQL

if [ -d "$SQL_DIR" ]; then
    while IFS= read -r f; do
        echo "Loading ${f##*/}"
        sql sytavan <"$f" || die "loading $f failed"
    done < <(find "$SQL_DIR" -maxdepth 1 -type f -name '*.sql' | LC_ALL=C sort)
fi

echo "MariaDB stand-in ready on 127.0.0.1:$PORT, database sytavan"
