#!/usr/bin/env bash
# Starts PostgreSQL, the stand-in for the SQL Server or Oracle parts database, unless it runs,
# and makes the user bomusr (password bompass) and the database bomparts from parts.sql anew.
# Prints the version and cluster when it started the server, so that the caller can stop it.
set -euo pipefail
read -r version cluster _ status _ < <(pg_lsclusters -h | head -n 1)
if [ "$status" != online ]; then
  pg_ctlcluster "$version" "$cluster" start >&2
  echo "$version $cluster"
fi
export PGOPTIONS="-c client_min_messages=warning"
as_postgres() { runuser -u postgres -- "$@"; }
as_postgres psql -qc "DROP DATABASE IF EXISTS bomparts" >&2
as_postgres psql -qc "DROP ROLE IF EXISTS bomusr" >&2
as_postgres psql -qc "CREATE ROLE bomusr LOGIN PASSWORD 'bompass'" >&2
as_postgres createdb -O bomusr bomparts >&2
PGPASSWORD=bompass psql -q -h localhost -U bomusr -d bomparts -v ON_ERROR_STOP=1 -f "$(dirname "$0")/parts.sql" >&2
