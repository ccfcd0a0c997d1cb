#!/bin/bash
# Database stand-in: SQL Server and Oracle can't run here, so Debian's PostgreSQL stands in for
# both. Starts the cluster, creates the roles and databases the code names (sa owning
# ZALSAVEX_RAUMPLANUNG, FLTEST owning orac, password "<password>") and loads src/darstellung.sql
# into each where the table is missing. Run as root; safe to run again.
set -e
cd "$(dirname "$0")/.."
command -v pg_ctlcluster >/dev/null || { apt-get update && apt-get install -y postgresql; }
v=$(ls /usr/lib/postgresql | sort -n | tail -1)
[ -d "/etc/postgresql/$v/main" ] || pg_createcluster "$v" main
pg_ctlcluster "$v" main status >/dev/null || pg_ctlcluster "$v" main start
sql() { runuser -u postgres -- psql -X -q -A -t -v ON_ERROR_STOP=1 "$@"; }
mk() {
  [ -n "$(sql -c "select 1 from pg_roles where rolname='$1'")" ] || sql -c "create role \"$1\" login password '<password>'"
  [ -n "$(sql -c "select 1 from pg_database where datname='$2'")" ] || sql -c "create database \"$2\" owner \"$1\""
  [ -n "$(sql -d "$2" -c "select to_regclass('darstellung')")" ] || sql -d "$2" -c "set role \"$1\"" -f - < src/darstellung.sql
}
mk sa ZALSAVEX_RAUMPLANUNG
mk FLTEST orac
