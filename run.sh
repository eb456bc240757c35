#!/usr/bin/env bash
# Builds the web parts and serves the example site on http://127.0.0.1:8080/ until stopped.
# "bash run.sh test" starts the same and runs the tests against it, then stops it.
set -euo pipefail
cd "$(dirname "$0")"
packages="mono-complete mono-fastcgi-server4 nginx-light mariadb-server odbc-mariadb unixodbc curl"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
fi
dotnet build src/IRWebPartsIRWebParts.vbproj -o example/bin
dotnet build stubs/ReportServer/ReportServer.vbproj -o .run/reportserver

trap 'kill $(jobs -p) 2>/dev/null; wait' EXIT
trap exit INT TERM
rm -rf .run/db
mariadb-install-db --user=root --datadir="$PWD/.run/db" --auth-root-authentication-method=normal >/dev/null
mariadbd --user=root --datadir="$PWD/.run/db" --socket="$PWD/.run/db.sock" --port=3307 --bind-address=127.0.0.1 2>.run/db.log &
until mariadb-admin --socket=.run/db.sock ping >/dev/null 2>&1; do sleep 1; done
mariadb --socket=.run/db.sock -e "CREATE DATABASE ir_system33"
cat src/schema.sql example/sample.sql | mariadb --socket=.run/db.sock ir_system33

export ODBCINI=$PWD/example/odbc.ini
mono .run/reportserver/ReportServer.exe 8081 &
fastcgi-mono-server4 /applications=/:"$PWD/example" /socket=tcp:127.0.0.1:9000 >.run/site.log 2>&1 &
nginx -p . -c example/nginx.conf &
until curl -sf -u jsmith: -o /dev/null http://127.0.0.1:8080/; do sleep 1; done
if [ "${1:-}" = test ]; then
  dotnet test tests
else
  echo "Serving http://127.0.0.1:8080/ (sign in as jsmith, mjones or bwhite); Ctrl-C stops it."
  wait
fi
