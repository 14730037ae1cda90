#!/usr/bin/env bash
# Installs Chromium for the browser test, starts the site as deploy/start.sh does, runs the VB tests
# in tests/ against it, stops what it started and exits with the tests' status.
set -uo pipefail
cd "$(dirname "$0")/.."
stop() {
    status=$?
    [ -f .run/mono.pid ] && kill "$(cat .run/mono.pid)" && rm .run/mono.pid
    [ -f .run/nginx.pid ] && nginx -p "$PWD/" -c deploy/nginx.conf -s stop
    [ -f .run/pg-started ] && pg_ctlcluster $(cat .run/pg-started) stop && rm .run/pg-started
    exit $status
}
trap stop EXIT
dpkg -s chromium >/dev/null 2>&1 || { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y chromium; } || exit 1
bash deploy/start.sh || exit 1
dotnet test tests/Tests.vbproj
