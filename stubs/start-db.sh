#!/usr/bin/env bash
# Starts PostgreSQL (Debian's cluster) on 127.0.0.1:5432, the server that the Oracle stand-in
# hands on to, and lays the database that the program's settings name anew: the user sepa, the
# database sepa, src/schema.sql, the stand-in's oracle.sql and the sample data.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
if ! pg_isready -q -h 127.0.0.1 -p 5432; then
  read -r version cluster _ < <(pg_lsclusters -h | head -n 1) || true
  if [ -z "${version:-}" ]; then
    version=$(ls /usr/lib/postgresql | sort -n | tail -n 1) cluster=main
    pg_createcluster "$version" "$cluster"
  fi
  pg_ctlcluster "$version" "$cluster" start
fi
runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 <<'SQL'
SET client_min_messages = warning;
DROP DATABASE IF EXISTS sepa WITH (FORCE);
DROP ROLE IF EXISTS sepa;
CREATE ROLE sepa LOGIN PASSWORD 'sepa';
CREATE DATABASE sepa OWNER sepa ENCODING 'UTF8' TEMPLATE template0;
SQL
for f in "$here/../src/schema.sql" "$here/Oracle.DataAccess/oracle.sql" "$here/sample-data.sql"; do
  PGPASSWORD=sepa psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U sepa -d sepa -f "$f"
done
