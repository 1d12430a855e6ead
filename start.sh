#!/usr/bin/env bash
# Starts the page at http://127.0.0.1:8080/: installs what is missing, starts PostgreSQL and loads the schema,
# builds, then runs fastcgi-mono-server4 (log: site.log) behind nginx. Run it again to restart.
set -e
cd "$(dirname "$0")"
command -v fastcgi-mono-server4 >/dev/null && command -v mcs >/dev/null && command -v nginx >/dev/null ||
    { apt-get update && apt-get install -y --no-install-recommends mono-fastcgi-server4 mono-devel nginx-light; }
pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start
su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname = 'microbio'\"" | grep -q 1 ||
    su postgres -c "psql -c \"CREATE ROLE microbio LOGIN PASSWORD 'microbio'\""
su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'microbio'\"" | grep -q 1 ||
    su postgres -c "createdb -O microbio microbio"
PGPASSWORD=microbio psql -h 127.0.0.1 -U microbio -d microbio -q -v ON_ERROR_STOP=1 -f src/App_Data/schema.sql
dotnet build src/App.vbproj
pkill -f fastcgi-mono-server4 || true
nginx -p "$PWD" -c nginx.conf -s stop 2>/dev/null || true
nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > site.log 2>&1 &
sleep 1
nginx -p "$PWD" -c nginx.conf
for i in $(seq 120); do curl -sf -o /dev/null http://127.0.0.1:8080/Login.aspx && break; sleep 1; done
echo "http://127.0.0.1:8080/MicroBiologyRequest.aspx"
