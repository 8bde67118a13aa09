#!/usr/bin/env bash
# Stand-in database (stands in for the ERP's SQL Server): starts PostgreSQL's cluster, creates
# afresh the role and database that the default drameLor.isi names and loads erp.sql into it.
set -euo pipefail
cd "$(dirname "$0")"
versao=15
pg_lsclusters -h | grep -q "^$versao main" || pg_createcluster $versao main
pg_ctlcluster $versao main start 2>/dev/null || true
until pg_isready -q -h localhost; do sleep 1; done
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL'
DROP DATABASE IF EXISTS dramelor WITH (FORCE);
DROP ROLE IF EXISTS dramelor;
CREATE ROLE dramelor LOGIN PASSWORD 'dramelor';
CREATE DATABASE dramelor OWNER dramelor;
SQL
PGPASSWORD=dramelor psql -q -h localhost -U dramelor -d dramelor -v ON_ERROR_STOP=1 -f erp.sql
