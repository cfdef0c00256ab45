#!/usr/bin/env bash
# Starts the MoPro ERP stand-in for 004_ValtatiaIPManager: the local PostgreSQL cluster, a role and
# database "mopro" (password mopro) holding the PUB schema of mopro_schema.sql, and - when no DSN
# "MoPro" exists yet - a user DSN for it (unixodbc + odbc-postgresql). Safe to run again; it
# reloads the schema, which empties the tables.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
dsn=${VALTATIA_MOPRO_DSN:-MoPro}

as_postgres() { if [ "$(id -u)" = 0 ]; then su postgres -c "$1"; else sudo -u postgres sh -c "$1"; fi; }

# Start every installed cluster that is down (Debian's postgresql-common).
pg_lsclusters -h | while read -r ver name port status _; do
  [ "$status" = online ] || pg_ctlcluster "$ver" "$name" start
done
for i in $(seq 1 30); do as_postgres "pg_isready -q" && break; sleep 0.5; done

as_postgres "psql -v ON_ERROR_STOP=1 -q -c \"DO \\\$\\\$ BEGIN IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = 'mopro') THEN CREATE ROLE mopro LOGIN PASSWORD 'mopro'; END IF; END \\\$\\\$;\""
as_postgres "psql -tAc \"SELECT 1 FROM pg_database WHERE datname='mopro'\"" | grep -q 1 || as_postgres "createdb -O mopro mopro"
PGPASSWORD=mopro PGOPTIONS="-c client_min_messages=warning" psql -h 127.0.0.1 -U mopro -d mopro -v ON_ERROR_STOP=1 -q -f "$here/mopro_schema.sql"

if ! odbcinst -q -s -n "$dsn" >/dev/null 2>&1; then
  cat >>"$HOME/.odbc.ini" <<INI
[$dsn]
Description=MoPro ERP stand-in (PostgreSQL, schema PUB)
Driver=PostgreSQL Unicode
Servername=127.0.0.1
Port=5432
Database=mopro
Username=mopro
Password=mopro
INI
fi
