#!/usr/bin/env bash
# Starts PostgreSQL (making the role, the database and its schema when missing), builds the page,
# serves it with fastcgi-mono-server4 behind nginx on 127.0.0.1 and prints its address.
set -e
cd "$(dirname "$0")"
mkdir -p run
pg_ctlcluster 15 main start 2>/dev/null || true
until pg_isready -q -h 127.0.0.1; do sleep 1; done
sql() { su postgres -c "psql -qtAc \"$1\""; }
[ "$(sql "SELECT 1 FROM pg_roles WHERE rolname='pharmacy'")" = 1 ] || sql "CREATE ROLE pharmacy LOGIN PASSWORD 'pharmacy'"
if [ "$(sql "SELECT 1 FROM pg_database WHERE datname='pharmacy'")" != 1 ]; then
  sql "CREATE DATABASE pharmacy OWNER pharmacy"
  PGPASSWORD=pharmacy psql -q -h 127.0.0.1 -U pharmacy -d pharmacy -v ON_ERROR_STOP=1 -f src/App_Data/Schema.sql
fi
dotnet build src -nologo -v q
if [ -f run/nginx.pid ]; then kill "$(cat run/nginx.pid)" 2>/dev/null || true; fi
pkill -f fastcgi-mono-server4.exe || true
sleep 1
setsid fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1 < /dev/null &
setsid nginx -p "$PWD/" -c "$PWD/nginx.conf" > run/nginx.log 2>&1 < /dev/null &
url=http://127.0.0.1:8080/PurchaseOrderPreparation.aspx
for _ in $(seq 60); do curl -sf -m 120 -o /dev/null "$url" && break; sleep 2; done
echo "$url"
