#!/usr/bin/env bash
# Builds the program and starts it against the local database that INI/初期設定.xml names
# (localhost:5432, database h7670dk), starting that PostgreSQL in /var/tmp/h7670dk-pg and loading
# db/H7670DK.sql with a system row for company 1 on first use. Without DISPLAY it starts Xvfb.
source "$(dirname "$0")/services.sh"
h7670dk_install
cd "$ROOT"
dotnet build src/H7670DK.vbproj -nologo -v q
export PGHOST=127.0.0.1 PGPORT=5432 PGUSER=postgres
psql -d postgres -Atc "select 1" >/dev/null 2>&1 || h7670dk_start_pg /var/tmp/h7670dk-pg 5432
if [ -z "$(psql -d postgres -Atc "select 1 from pg_database where datname='h7670dk'")" ]; then
  createdb h7670dk
  psql -q -d h7670dk -f db/H7670DK.sql
  psql -q -d h7670dk -c "INSERT INTO SYSTM (KAISYA, NM, HAJIME, SIME, HOSEI) VALUES (1, 'SAMPLE', 4, 0, 0)"
fi
[ -n "${DISPLAY:-}" ] || h7670dk_start_xvfb
cd src/bin/Debug/net48
MONO_IOMAP=all exec mono H7670DK.exe "$@"
