#!/usr/bin/env bash
# Starts MariaDB if it is not running and loads db/ when the database is not there yet
# (RELOAD=1 drops and loads it again), then the stand-ins of stubs/*.sql.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
if ! mariadb-admin ping --silent 2>/dev/null; then
  (service mariadb start || service mysql start) >/dev/null
  for _ in $(seq 60); do mariadb-admin ping --silent 2>/dev/null && break; sleep 1; done
fi
if [ "${RELOAD:-0}" = 1 ]; then mariadb -e "DROP DATABASE IF EXISTS obrivia"; fi
if ! mariadb -e "USE obrivia" 2>/dev/null; then
  for f in "$here"/[0-9]*.sql "$here"/../stubs/*.sql; do mariadb < "$f"; done
  echo "db/ loaded"
fi
