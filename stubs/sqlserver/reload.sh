#!/usr/bin/env bash
# Stands in for SQL Server's database (the system's CorporateV10 database): re-creates the
# PostgreSQL database from sql/*.sql (in name order). Starts PostgreSQL 15 if it is not running
# and creates the login role standin/standin (used by the listener) if missing.
# Usage: reload.sh [database]   (default corporatev10)
set -euo pipefail
here="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
db="${1:-corporatev10}"

if ! pg_lsclusters -h 2>/dev/null | awk '$1 == "15" && $2 == "main" { print $4 }' | grep -q online; then
    pg_ctlcluster 15 main start
fi

as_postgres() {
    if [ "$(id -un)" = postgres ]; then "$@"; else su postgres -c "$(printf '%q ' "$@")"; fi
}

as_postgres psql -qX -v ON_ERROR_STOP=1 -d postgres <<SQL >/dev/null
SET client_min_messages = warning;
DO \$\$BEGIN
  IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'standin') THEN
    CREATE ROLE standin LOGIN SUPERUSER PASSWORD 'standin';
  END IF;
END\$\$;
DROP DATABASE IF EXISTS "$db" WITH (FORCE);
CREATE DATABASE "$db" OWNER standin;
SQL

export PGPASSWORD=standin PGOPTIONS='-c client_min_messages=warning'
for f in "$here"/sql/*.sql; do
    psql -qX -v ON_ERROR_STOP=1 -h 127.0.0.1 -U standin -d "$db" -f "$f" >/dev/null
done
