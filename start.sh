#!/usr/bin/env bash
# Builds the form, starts PostgreSQL with its schema, Mono's FastCGI server and nginx, and prints the form's address.
set -e
cd "$(dirname "$0")"
top=$PWD
mkdir -p .run
dotnet build src/App.vbproj -nologo -v q
pg_ctlcluster 15 main start 2>/dev/null || true
sql() { runuser -u postgres -- psql -qtAc "$1"; }
[ "$(sql "SELECT 1 FROM pg_roles WHERE rolname = 'emr'")" = 1 ] || sql "CREATE ROLE emr LOGIN PASSWORD 'emr'"
[ "$(sql "SELECT 1 FROM pg_database WHERE datname = 'emr'")" = 1 ] || sql "CREATE DATABASE emr OWNER emr"
PGPASSWORD=emr PGOPTIONS=--client-min-messages=warning psql -q -o /dev/null -h 127.0.0.1 -U emr -d emr -f src/db/schema.sql
pkill -f fastcgi-mono-server4 && sleep 1 || true
[ -f .run/nginx.pid ] && kill "$(cat .run/nginx.pid)" 2>/dev/null || true
PATH="$top/src/stubs:$PATH" nohup fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000 >.run/mono.log 2>&1 &
sleep 1
nginx -p "$top/" -c "$top/nginx.conf"
curl -sf --retry 60 --retry-connrefused --retry-delay 1 -o /dev/null http://127.0.0.1:8080/stubs/SignIn.aspx
echo "Form: http://127.0.0.1:8080/EMR/InfertilitySemenanalysis.aspx?pt_no=P1001&VisitNo=V1&DoCode=D1&VisitDate=$(date +%d/%m/%Y)&OPIP=OP"
