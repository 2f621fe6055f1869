#!/usr/bin/env bash
# Starts the project's MariaDB as the current user, on 127.0.0.1 only, with its data in .db/, and
# loads db/schema.sql into the database ixralio where that does not exist yet. A running server is
# left as it is. "db/start.sh reset" drops the database first, so that the schema is loaded anew.
set -eu
cd "$(dirname "$0")/.."
DIR=$PWD/.db
ME=$(id -un)
SQL="mariadb --no-defaults --socket=$DIR/mysqld.sock -u$ME"
if ! $SQL -e 'SELECT 1' >/dev/null 2>&1; then
  if [ ! -d "$DIR/data" ]; then
    mkdir -p "$DIR"
    mariadb-install-db --no-defaults --user="$ME" --datadir="$DIR/data" --lower-case-table-names=1 >"$DIR/install.log"
  fi
  mariadbd --no-defaults --user="$ME" --datadir="$DIR/data" --socket="$DIR/mysqld.sock" \
    --bind-address=127.0.0.1 --port="${IXRALIO_DB_PORT:-3307}" --skip-name-resolve \
    --lower-case-table-names=1 --log-error="$DIR/error.log" --pid-file="$DIR/mysqld.pid" </dev/null >/dev/null 2>&1 &
  for _ in $(seq 60); do $SQL -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
fi
if [ "${1:-}" = reset ]; then
  $SQL -e 'DROP DATABASE IF EXISTS ixralio'
fi
if ! $SQL -e 'USE ixralio' 2>/dev/null; then
  $SQL -e "CREATE DATABASE ixralio;
    CREATE USER IF NOT EXISTS 'ixralio'@'127.0.0.1' IDENTIFIED BY 'ixralio';
    GRANT ALL ON ixralio.* TO 'ixralio'@'127.0.0.1';"
  $SQL ixralio <db/schema.sql || { $SQL -e "DROP DATABASE ixralio"; exit 1; }
fi
