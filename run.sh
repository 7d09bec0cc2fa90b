#!/usr/bin/env bash
# bash run.sh start: builds and serves the site on 127.0.0.1:$PORT (8080) with its own MariaDB until stopped.
# bash run.sh test:  the same, runs the tests, stops what it started and exits with the tests' code.
set -e
cd "$(dirname "$0")"
export PORT=${PORT:-8080}
D=$PWD/.run
mkdir -p "$D"
npm install --no-audit --no-fund --silent
dotnet build src/App.vbproj -p:UseSharedCompilation=false -v:q -nologo

if [ ! -d "$D/data" ]; then
    mariadb-install-db --no-defaults --datadir="$D/data" --user=root --auth-root-authentication-method=normal --skip-test-db >/dev/null
    NEW_DB=1
fi
mariadbd --no-defaults --datadir="$D/data" --socket="$D/mysqld.sock" --pid-file="$D/mysqld.pid" --port=3307 --bind-address=127.0.0.1 --user=root --skip-name-resolve --log-error="$D/error.log" &
stop() {
    kill $(jobs -p) 2>/dev/null || true
    mariadb-admin --no-defaults --socket="$D/mysqld.sock" -uroot shutdown 2>/dev/null || true
    wait
}
trap stop EXIT
until mariadb-admin --no-defaults --socket="$D/mysqld.sock" -uroot ping >/dev/null 2>&1; do sleep 0.2; done
[ -z "$NEW_DB" ] || mariadb --no-defaults --socket="$D/mysqld.sock" -uroot < db/schema.sql

fastcgi-mono-server4 --applications=/:"$PWD/src" --socket=tcp:127.0.0.1:9000 >"$D/fastcgi.log" 2>&1 &
sed "s/8080/$PORT/" nginx.conf > "$D/nginx.conf"
nginx -p "$PWD" -c "$D/nginx.conf" &
URL="http://127.0.0.1:$PORT/licensing/cisco-v3-mia/license.aspx"
while [[ $(curl -s -o /dev/null -w '%{http_code}' "$URL") =~ ^(000|502)$ ]]; do sleep 0.5; done

if [ "$1" = test ]; then
    dotnet test tests/Tests.vbproj -nologo
else
    echo "Serving $URL?SchemeGUID=...&CuNr=... (Ctrl-C stops)"
    wait
fi
