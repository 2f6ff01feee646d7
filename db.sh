#!/usr/bin/env bash
# Starts the project's PostgreSQL cluster on 127.0.0.1 (port PGPORT, default 5433) and, when the
# database APP_DB (default app) is new, loads db/*.sql into it. The data folder lies outside git
# (APP_PGDATA). APP_DB_RESET=1 drops the database first, so that it loads afresh.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
PGPORT=${PGPORT:-5433}
PGDATA=${APP_PGDATA:-/var/tmp/app-pgdata}
DB=${APP_DB:-app}
bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
if [ ! -f "$PGDATA/PG_VERSION" ]; then
  mkdir -p "$PGDATA" && chown postgres "$PGDATA"
  su postgres -c "$bin/initdb -D '$PGDATA' -A trust -U postgres" >/dev/null
fi
if ! su postgres -c "$bin/pg_ctl -D '$PGDATA' status" >/dev/null 2>&1; then
  su postgres -c "$bin/pg_ctl -D '$PGDATA' -l '$PGDATA/log' -w -o \"-h 127.0.0.1 -p $PGPORT -k /tmp\" start" >/dev/null
fi
psql="psql -h 127.0.0.1 -p $PGPORT -U postgres -v ON_ERROR_STOP=1 -q"
if [ "${APP_DB_RESET:-}" = 1 ]; then
  $psql -c "select pg_terminate_backend(pid) from pg_stat_activity where datname='$DB'" -o /dev/null
  $psql -c "drop database if exists $DB"
fi
if [ -z "$($psql -tAc "select 1 from pg_database where datname='$DB'")" ]; then
  $psql -c "create role app login password 'app'" 2>/dev/null || true
  $psql -c "create database $DB owner app"
  for f in "$here"/db/*.sql; do
    [ -e "$f" ] && PGPASSWORD=app psql -h 127.0.0.1 -p "$PGPORT" -U app -d "$DB" -v ON_ERROR_STOP=1 -q -o /dev/null -f "$f"
  done
fi
