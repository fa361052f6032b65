#!/usr/bin/env bash
# Creates a fresh company database from the scripts in db/, in name order.
# Usage: db/load.sh DBNAME [psql connection options, e.g. -h 127.0.0.1 -p 55432 -U postgres]
set -euo pipefail
db="$1"; shift
here="$(cd "$(dirname "$0")" && pwd)"
psql -v ON_ERROR_STOP=1 -q "$@" -d postgres -c "DROP DATABASE IF EXISTS \"$db\" WITH (FORCE)" -c "CREATE DATABASE \"$db\""
for f in "$here"/[0-9]*.sql; do
  psql -v ON_ERROR_STOP=1 -v reports="$here/reports" -q "$@" -d "$db" -f "$f"
done
