#!/bin/bash
# Builds the page and its tests, serves a copy of the site through start.sh on a database of
# src/App_Data/schema.sql plus tests/data.sql, and runs the tests against it.
set -e
cd "$(dirname "$0")"
dotnet build src/App.vbproj -nologo -v q
dotnet build tests/Tests.vbproj -nologo -v q
site=$(mktemp -d)
cp -r src/. "$site"
rm -f "$site"/App_Data/CAS.db "$site"/App_Data/ErrorLog.txt
sqlite3 "$site/App_Data/CAS.db" < src/App_Data/schema.sql
sqlite3 "$site/App_Data/CAS.db" < tests/data.sql
SITE="$site" ./start.sh &
server=$!
trap 'kill $server; wait $server; rm -rf "$site"' EXIT
for i in $(seq 60); do
    curl -sf -o /dev/null http://127.0.0.1:8080/RadiologyAjaxRequest.aspx && break
    sleep 1
done
mono tests/bin/Tests.exe "$site"
