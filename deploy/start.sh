#!/usr/bin/env bash
# Starts the radiology dashboard on http://127.0.0.1:8080/: installs what is missing, starts PostgreSQL
# with the cas database, builds the site and starts Mono's fastcgi server behind nginx.
# What it starts is listed in .run/ (mono.pid, nginx.pid, pg-started) for deploy/test.sh to stop.
set -euo pipefail
cd "$(dirname "$0")/.."
root=$(pwd)
mkdir -p .run

need=()
for package in mono-devel mono-fastcgi-server4 libmono-system-web-extensions4.0-cil nginx-light postgresql curl; do
    dpkg -s "$package" >/dev/null 2>&1 || need+=("$package")
done
if [ ${#need[@]} -gt 0 ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y "${need[@]}"
fi

if ! pg_lsclusters -h | grep -q online; then
    cluster=$(pg_lsclusters -h | head -n 1)
    pg_ctlcluster $(echo "$cluster" | cut -d' ' -f1) $(echo "$cluster" | cut -d' ' -f2) start
    echo "$cluster" | cut -d' ' -f1,2 > .run/pg-started
fi
as_postgres() { runuser -u postgres -- "$@"; }
as_postgres psql -tAc "SELECT 1 FROM pg_roles WHERE rolname = 'cas'" | grep -q 1 || as_postgres psql -c "CREATE ROLE cas LOGIN PASSWORD 'cas'"
as_postgres psql -tAc "SELECT 1 FROM pg_database WHERE datname = 'cas'" | grep -q 1 || as_postgres createdb -O cas cas
export PGPASSWORD=cas
psql -h 127.0.0.1 -U cas -d cas -tAc "SELECT to_regclass('radorder')" | grep -q radorder ||
    psql -h 127.0.0.1 -U cas -d cas -v ON_ERROR_STOP=1 -q -f src/App_Data/schema.sql

if [ -f src/package.json ]; then (cd src && npm install --no-audit --no-fund); fi
dotnet build src/App.vbproj -nologo -v q

nohup fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 > .run/mono.log 2>&1 &
echo $! > .run/mono.pid
nginx -p "$root/" -c deploy/nginx.conf
for _ in $(seq 60); do
    curl -fs -o /dev/null http://127.0.0.1:8080/Login.aspx && break
    sleep 1
done
echo "The dashboard is at http://127.0.0.1:8080/Login.aspx (sign-in stand-in: give a user code and a hospital code)."
