#!/bin/bash
# Starts a private MariaDB server for the stand-ins of the pharmacy management programs:
# servidor.sh DIR. It listens on 127.0.0.1:13306 (socket DIR/mysqld.sock), with table names
# case-insensitive as on Windows, and loads every schema in this folder. Stop it with
# kill "$(cat DIR/mysqld.pid)".
set -e
DIR=$1
AQUI=$(cd "$(dirname "$0")" && pwd)
if [ -f "$DIR/mysqld.pid" ]; then kill "$(cat "$DIR/mysqld.pid")" 2>/dev/null || true; sleep 1; fi
rm -rf "$DIR" && mkdir -p "$DIR"
mariadb-install-db --user=root --datadir="$DIR/datos" > "$DIR/instalacion.log" 2>&1
mariadbd --user=root --datadir="$DIR/datos" --socket="$DIR/mysqld.sock" --pid-file="$DIR/mysqld.pid" \
  --port=13306 --bind-address=127.0.0.1 --lower-case-table-names=1 --skip-log-bin > "$DIR/mariadb.log" 2>&1 &
for i in $(seq 120); do
  mariadb-admin --socket="$DIR/mysqld.sock" -u root ping > /dev/null 2>&1 && break
  sleep 0.5
done
for ESQUEMA in "$AQUI"/*.sql; do
  mariadb --socket="$DIR/mysqld.sock" -u root < "$ESQUEMA"
done
