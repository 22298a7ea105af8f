#!/usr/bin/env bash
# Sets the PMS database up from nothing on the local PostgreSQL server: role and database pms,
# orafce (its oracle schema on the search_path), the host stand-in's tables, then the PMS schema.
set -euo pipefail
cd "$(dirname "$0")"
su postgres -c "psql -v ON_ERROR_STOP=1 -q" <<'SQL'
set client_min_messages = warning;
drop database if exists pms;
do $$ begin if not exists (select from pg_roles where rolname = 'pms') then create role pms login password 'pms'; end if; end $$;
create database pms owner pms;
\c pms
create extension orafce;
alter database pms set search_path = "$user", public, oracle;
SQL
for f in stubs/host.sql 002_PMSServerSideScript/db/pms.sql; do
  PGPASSWORD=pms psql -v ON_ERROR_STOP=1 -q -h localhost -U pms -d pms -f "$f"
done
echo "database pms is ready"
