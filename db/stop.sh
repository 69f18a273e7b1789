#!/usr/bin/env bash
# Stops the MariaDB that db/start.sh started (same $LORRANOR_DB_DIR); the data folder stays.
set -u
dir=${LORRANOR_DB_DIR:-/tmp/lorranor-mariadb}
[ -f "$dir/mysqld.pid" ] || exit 0
pid=$(cat "$dir/mysqld.pid")
kill "$pid" 2>/dev/null
for _ in $(seq 60); do kill -0 "$pid" 2>/dev/null || break; sleep 1; done
rm -f "$dir/mysqld.pid"
