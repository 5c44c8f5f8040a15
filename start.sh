#!/bin/bash
# Serves the site (src/, or $SITE) on http://127.0.0.1:8080: ASP.NET under fastcgi-mono-server4 behind nginx.
# Creates App_Data/CAS.db from src/App_Data/schema.sql when it is missing. Stops both on Ctrl+C or TERM.
set -e
cd "$(dirname "$0")"
site=$(readlink -f "${SITE:-src}")
[ -f "$site/App_Data/CAS.db" ] || sqlite3 "$site/App_Data/CAS.db" < src/App_Data/schema.sql
run=$(mktemp -d)
fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:9000 &
fcgi=$!
nginx -p "$run" -c "$PWD/host/nginx.conf" &
web=$!
trap 'kill $fcgi $web 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
wait -n
