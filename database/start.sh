#!/bin/bash
# Starts Debian's PostgreSQL and, when they are missing, creates the role icdas and the databases
# ICDAS2_1 (schema.sql loaded) and ICDAS2_1_Archive. --reset drops and creates both anew.
set -e
cd "$(dirname "$0")"
pg_ctlcluster 15 main start >/dev/null 2>&1 || pg_ctlcluster 15 main status >/dev/null
admin() { su postgres -c "psql -qAt -v ON_ERROR_STOP=1"; }
admin <<'SQL'
DO $$ BEGIN
    IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'icdas') THEN
        CREATE ROLE icdas LOGIN PASSWORD 'icdas';
    END IF;
END $$;
SQL
for db in ICDAS2_1 ICDAS2_1_Archive; do
    [ "$1" = --reset ] && echo "DROP DATABASE IF EXISTS \"$db\" WITH (FORCE)" | admin
    if [ -z "$(echo "SELECT 1 FROM pg_database WHERE datname = '$db'" | admin)" ]; then
        echo "CREATE DATABASE \"$db\" OWNER icdas" | admin
        if [ $db = ICDAS2_1 ]; then
            PGPASSWORD=icdas psql -qAt -v ON_ERROR_STOP=1 -h localhost -U icdas -d $db -f schema.sql
        fi
    fi
done
