#!/usr/bin/env bash
# Starts a private MariaDB for LorraNor on 127.0.0.1:3306 and loads db/schema.sql into it.
# The data folder (default /tmp/lorranor-mariadb, or $LORRANOR_DB_DIR) is made on the first start
# with lower_case_table_names=1; later starts reuse it. Stop it with db/stop.sh.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
dir=${LORRANOR_DB_DIR:-/tmp/lorranor-mariadb}
user=$(id -un)
opts=(--no-defaults --datadir="$dir/data" --lower-case-table-names=1)
if [ ! -d "$dir/data/mysql" ]; then
  mkdir -p "$dir"
  mariadb-install-db "${opts[@]}" --user="$user" --auth-root-authentication-method=socket \
    --skip-test-db >"$dir/install.log" 2>&1
fi
if ! mariadb-admin --no-defaults --socket="$dir/mysqld.sock" -u root ping >/dev/null 2>&1; then
  mariadbd "${opts[@]}" --user="$user" --bind-address=127.0.0.1 --port=3306 \
    --socket="$dir/mysqld.sock" --pid-file="$dir/mysqld.pid" --log-error="$dir/error.log" \
    </dev/null >>"$dir/error.log" 2>&1 &
  for _ in $(seq 60); do
    mariadb-admin --no-defaults --socket="$dir/mysqld.sock" -u root ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
mariadb --no-defaults --socket="$dir/mysqld.sock" -u root <"$here/schema.sql"
echo "MariaDB is up on 127.0.0.1:3306 (data in $dir), schema loaded"
