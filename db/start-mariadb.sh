#!/bin/bash
# Starts this repository's own MariaDB server on 127.0.0.1:3307 (data in .data/mariadb), or reuses the one
# already running there, then drops and recreates database galtevio and loads db/*.sql in name order.
# Connection string: Server=127.0.0.1;Port=3307;Database=galtevio;User ID=galtevio;Password=galtevio;...
set -euo pipefail
cd "$(dirname "$0")/.."
DATA="$PWD/.data/mariadb"
SOCK="$DATA/mariadbd.sock"
PORT=3307

if [ ! -x /usr/sbin/mariadbd ]; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
fi

SERVER_OPTS=(--no-defaults --datadir="$DATA/db" --lower-case-table-names=1
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci
    --sql-mode=STRICT_TRANS_TABLES,ERROR_FOR_DIVISION_BY_ZERO,NO_ENGINE_SUBSTITUTION,NO_BACKSLASH_ESCAPES)
[ "$(id -u)" = 0 ] && SERVER_OPTS+=(--user=root)
ROOT_SQL=(mariadb --no-defaults --default-character-set=utf8mb4 --socket="$SOCK" -uroot)

alive() { mariadb-admin --no-defaults --socket="$SOCK" -uroot ping >/dev/null 2>&1; }

if ! alive; then
    if mariadb-admin --no-defaults -h127.0.0.1 -P$PORT ping >/dev/null 2>&1; then
        echo "Port $PORT is held by another server (not $DATA); stop it first." >&2
        exit 1
    fi
    if [ ! -d "$DATA/db/mysql" ]; then
        mkdir -p "$DATA"
        mariadb-install-db "${SERVER_OPTS[@]}" --auth-root-authentication-method=socket >"$DATA/install.log" 2>&1 \
            || { cat "$DATA/install.log" >&2; exit 1; }
    fi
    setsid /usr/sbin/mariadbd "${SERVER_OPTS[@]}" --bind-address=127.0.0.1 --port=$PORT --socket="$SOCK" \
        --pid-file="$DATA/mariadbd.pid" --log-error="$DATA/error.log" --skip-log-bin </dev/null >/dev/null 2>&1 &
    for _ in $(seq 60); do alive && break; sleep 0.5; done
    alive || { tail -20 "$DATA/error.log" >&2; exit 1; }
fi

"${ROOT_SQL[@]}" <<'SQL'
DROP DATABASE IF EXISTS galtevio;
CREATE DATABASE galtevio CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE USER IF NOT EXISTS 'galtevio'@'127.0.0.1' IDENTIFIED BY 'galtevio';
CREATE USER IF NOT EXISTS 'galtevio'@'localhost' IDENTIFIED BY 'galtevio';
GRANT ALL ON galtevio.* TO 'galtevio'@'127.0.0.1', 'galtevio'@'localhost';
SQL
for f in db/*.sql; do
    "${ROOT_SQL[@]}" galtevio <"$f" || { echo "Loading $f failed." >&2; exit 1; }
done
echo "MariaDB ready on 127.0.0.1:$PORT, database galtevio loaded from db/*.sql."
