#!/usr/bin/env bash
# Sets the database up: role and database dl54 (when absent), then the schema (drops and recreates it).
# Run as root or as a user that may sudo to postgres; PostgreSQL must be running on localhost.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else sudo -u postgres "$@"; fi; }
cd /tmp
as_pg psql -tAc "SELECT 1 FROM pg_roles WHERE rolname='dl54'" | grep -q 1 || as_pg psql -qc "CREATE ROLE dl54 LOGIN PASSWORD 'dl54'"
as_pg psql -tAc "SELECT 1 FROM pg_database WHERE datname='dl54'" | grep -q 1 || as_pg psql -qc "CREATE DATABASE dl54 OWNER dl54"
PGPASSWORD=dl54 psql -h localhost -U dl54 -d dl54 -q -v ON_ERROR_STOP=1 -f "$here/schema.sql"
