#!/usr/bin/env bash
# Makes (anew) a database for nServerApp on the local PostgreSQL:
#   database/create.sh DATABASE USER PASSWORD
# The user gets the password and owns the database; the SQL Server compatibility objects of the
# ADODB stand-in come first, then the schema.
set -euo pipefail
export PGOPTIONS="--client-min-messages=warning"
cd "$(dirname "$0")/.."
db=$1 user=$2 password=$3
psql_admin() { if [ "$(id -u)" = 0 ]; then su postgres -c "psql -v ON_ERROR_STOP=1 -q $*"; else psql -v ON_ERROR_STOP=1 -q "$@"; fi; }
psql_admin -d postgres <<SQL
DROP DATABASE IF EXISTS "$db" WITH (FORCE);
DO \$\$ BEGIN
  IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = '$user') THEN CREATE ROLE "$user" LOGIN; END IF;
END \$\$;
ALTER ROLE "$user" WITH LOGIN CREATEDB PASSWORD '$password';
CREATE DATABASE "$db" OWNER "$user";
SQL
PGPASSWORD=$password psql -h 127.0.0.1 -U "$user" -d "$db" -v ON_ERROR_STOP=1 -q \
  -f stubs/ADODB/sqlserver_compat.sql -f database/schema.sql
