#!/usr/bin/env bash
# Builds the site, creates the SQLite database from src/App_Data/schema.sql when it is missing,
# and serves the site on http://127.0.0.1:$PORT/wsmmonitoreo.asmx until it is stopped.
set -e
cd "$(dirname "$0")"
PORT="${PORT:-8080}"
FASTCGI_PORT="${FASTCGI_PORT:-9080}"
RUN="$PWD/run"

dotnet build src/wsmmmonitoreo.vbproj -nologo -v q
[ -f src/App_Data/monitoreo.db ] || sqlite3 src/App_Data/monitoreo.db < src/App_Data/schema.sql
mkdir -p "$RUN"
sed -e "s|@PORT@|$PORT|g" -e "s|@FASTCGI_PORT@|$FASTCGI_PORT|g" -e "s|@RUN@|$RUN|g" -e "s|@SITE@|$PWD/src|g" \
    conf/nginx.conf > "$RUN/nginx.conf"

trap 'kill $FASTCGI $NGINX 2>/dev/null' EXIT
trap 'exit 0' INT TERM
fastcgi-mono-server4 --applications=/:"$PWD/src" --socket=tcp:127.0.0.1:"$FASTCGI_PORT" &
FASTCGI=$!
nginx -c "$RUN/nginx.conf" -g 'daemon off;' &
NGINX=$!
echo "wsmmonitoreo: http://127.0.0.1:$PORT/wsmmonitoreo.asmx"
wait -n
