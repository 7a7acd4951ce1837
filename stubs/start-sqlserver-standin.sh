#!/usr/bin/env bash
# Stand-in for SQL Server, for the tests: a MariaDB server (Debian's mariadb-server) started with
# --sql-mode=MSSQL, so it takes [bracketed] names, @parameters and SELECT @@IDENTITY. It listens on
# 127.0.0.1 only (port 13306), keeps its data in /tmp/strataframe-sqlserver-standin, has a database
# named dbo so [dbo].[Table] resolves, and a user stratatest (password stratatest) for the tests.
# Does nothing when it is already running. STANDIN_PORT and STANDIN_DIR start a second one beside it.
set -euo pipefail
export PATH="$PATH:/usr/sbin:/sbin"

port=${STANDIN_PORT:-13306}
dir=${STANDIN_DIR:-/tmp/strataframe-sqlserver-standin}
sock=$dir/mysqld.sock

ping() { mariadb-admin --no-defaults -S "$sock" -uroot ping >/dev/null 2>&1; }
ping && exit 0

if [ ! -d "$dir/mysql" ]; then
    mkdir -p "$dir"
    mariadb-install-db --no-defaults --user=root --datadir="$dir" --auth-root-authentication-method=socket \
        --skip-test-db >"$dir/install.log" 2>&1 || { cat "$dir/install.log"; exit 1; }
fi

mariadbd --no-defaults --user=root --datadir="$dir" --socket="$sock" --pid-file="$dir/mysqld.pid" \
    --port=$port --bind-address=127.0.0.1 --sql-mode=MSSQL --skip-log-bin --innodb-buffer-pool-size=64M \
    --log-error="$dir/error.log" >/dev/null 2>&1 &

for _ in $(seq 60); do ping && break; sleep 0.5; done
ping || { echo "the SQL Server stand-in did not start; see $dir/error.log" >&2; exit 1; }

mariadb --no-defaults -S "$sock" -uroot <<'SQL'
CREATE DATABASE IF NOT EXISTS dbo;
CREATE USER IF NOT EXISTS 'stratatest'@'127.0.0.1' IDENTIFIED BY 'stratatest';
GRANT ALL PRIVILEGES ON *.* TO 'stratatest'@'127.0.0.1';
SQL
