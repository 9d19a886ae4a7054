#!/bin/bash
# Serves the print page at http://127.0.0.1:${PORT:-8080}/: fastcgi-mono-server4 for the site behind
# nginx. SITE names another site folder (the tests use one with their own database); the database
# App_Data/cas.db is made from src/App_Data/schema.sql when missing. Stopping this script stops both.
set -e
root=$(cd "$(dirname "$0")" && pwd)
site=${SITE:-$root/src}
port=${PORT:-8080}
fcgi=$((port + 1000))
mkdir -p "$site/App_Data"
[ -f "$site/App_Data/cas.db" ] || sqlite3 "$site/App_Data/cas.db" < "$root/src/App_Data/schema.sql"
run=$(mktemp -d)
chmod 755 "$run"
sed -e "s|@ROOT@|$site|; s|@PORT@|$port|; s|@FCGI@|$fcgi|; s|@RUN@|$run|g" "$root/nginx.conf" > "$run/nginx.conf"
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$fcgi > "$run/mono.log" 2>&1 &
mono=$!
nginx -c "$run/nginx.conf" -g 'daemon off;' &
web=$!
trap 'kill $mono $web 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
echo "Serving $site at http://127.0.0.1:$port/"
wait -n
