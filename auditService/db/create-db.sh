#!/usr/bin/env bash
# Creates the database DBNAME from schema.sql beside this script, unless it exists already.
# Logs on as role audit on 127.0.0.1; the password comes from PGPASSWORD, else "audit".
#   usage: create-db.sh DBNAME
set -euo pipefail
db="${1:?usage: create-db.sh DBNAME}"
export PGPASSWORD="${PGPASSWORD:-audit}"
run() { psql -h 127.0.0.1 -U audit -X -q -v ON_ERROR_STOP=1 -v db="$db" "$@"; }
if [ "$(run -d postgres -tA <<< "SELECT 1 FROM pg_database WHERE datname = :'db'")" != 1 ]; then
  run -d postgres <<< 'CREATE DATABASE :"db"'
  run -d "$db" -f "$(dirname "$0")/schema.sql"
  echo "database $db created"
fi
