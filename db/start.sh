#!/usr/bin/env bash
# Starts a MariaDB server of its own on 127.0.0.1:3307 (reused when it runs already) and creates database pos afresh from db/schema.sql.
set -e
cd "$(dirname "$0")"
if ! command -v mariadbd >/dev/null || ! odbcinst -q -d -n "MariaDB Unicode" >/dev/null 2>&1; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends mariadb-server odbc-mariadb unixodbc
fi
SQL="mariadb --no-defaults -h 127.0.0.1 -P 3307 -u root"
if ! $SQL -e "select 1" >/dev/null 2>&1; then
  DATA=$(mktemp -d)
  mariadb-install-db --no-defaults --user=root --datadir="$DATA/data" --auth-root-authentication-method=normal >/dev/null
  mariadbd --no-defaults --user=root --datadir="$DATA/data" --socket="$DATA/sock" --bind-address=127.0.0.1 --port=3307 --lower-case-table-names=1 >"$DATA/log" 2>&1 &
  for i in $(seq 60); do $SQL -e "select 1" >/dev/null 2>&1 && break; sleep 1; done
fi
$SQL -e "DROP DATABASE IF EXISTS pos; CREATE DATABASE pos"
$SQL pos < schema.sql
