#!/usr/bin/env bash
# Prepares this machine for CREmpMgr80's tests and example. Run as root; safe to run again.
# Installs Mono and PostgreSQL where missing, starts PostgreSQL, creates the role and the
# database crempmgr and applies src/CREmpMgr80.sql.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! dpkg -s postgresql >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete postgresql
fi
service postgresql start
until runuser -u postgres -- pg_isready -q; do sleep 1; done
psqlpg() { runuser -u postgres -- psql -v ON_ERROR_STOP=1 -tAc "$1"; }
[ "$(psqlpg "SELECT 1 FROM pg_roles WHERE rolname='crempmgr'")" = 1 ] ||
    psqlpg "CREATE ROLE crempmgr LOGIN PASSWORD 'crempmgr'"
[ "$(psqlpg "SELECT 1 FROM pg_database WHERE datname='crempmgr'")" = 1 ] ||
    psqlpg "CREATE DATABASE crempmgr OWNER crempmgr"
PGPASSWORD=crempmgr psql -q -v ON_ERROR_STOP=1 -h localhost -U crempmgr -d crempmgr -f src/CREmpMgr80.sql
