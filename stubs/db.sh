#!/usr/bin/env bash
# Starts the local PostgreSQL that stands in for the host's database, creates the role and the
# database shopaid where they are missing, and loads schema.sql anew. Safe to run again.
set -euo pipefail
cd "$(dirname "$0")"
service postgresql start
until pg_isready -q; do sleep 1; done
as_postgres() { su postgres -c "psql -v ON_ERROR_STOP=1 -qtAc \"$1\""; }
[ "$(as_postgres "SELECT 1 FROM pg_roles WHERE rolname = 'shopaid'")" = 1 ] ||
    as_postgres "CREATE ROLE shopaid LOGIN PASSWORD 'shopaid'"
[ "$(as_postgres "SELECT 1 FROM pg_database WHERE datname = 'shopaid'")" = 1 ] ||
    as_postgres "CREATE DATABASE shopaid OWNER shopaid"
PGPASSWORD=shopaid PGOPTIONS="-c client_min_messages=warning" psql -q -v ON_ERROR_STOP=1 -h localhost -U shopaid -d shopaid -f schema.sql
