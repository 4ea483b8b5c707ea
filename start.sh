#!/bin/bash
# Starts PostgreSQL, makes the database where absent, builds the site and serves it on 127.0.0.1:8080.
set -e
cd "$(dirname "$0")"
pg_ctlcluster 15 main start 2>/dev/null || true
if ! su postgres -c "psql -Atc \"SELECT 1 FROM pg_roles WHERE rolname = 'bulkclone'\"" | grep -q 1; then
    su postgres -c "psql -c \"CREATE ROLE bulkclone LOGIN PASSWORD 'bulkclone'\" && createdb -O bulkclone bulkclone"
    PGPASSWORD=bulkclone psql -q -h 127.0.0.1 -U bulkclone -f src/App_Data/schema.sql bulkclone
fi
dotnet build src/App.vbproj
mkdir -p src/upload && ln -sfn upload src/Upload
pkill -f fastcgi-mono-server4 && while pgrep -f fastcgi-mono-server4 > /dev/null; do sleep 1; done
nginx -s stop -c "$PWD/nginx.conf" 2>/dev/null || true
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > /tmp/bulkclone-mono.log 2>&1 &
nginx -c "$PWD/nginx.conf"
until (echo > /dev/tcp/127.0.0.1/9000) 2>/dev/null; do sleep 1; done
