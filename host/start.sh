#!/usr/bin/env bash
# Starts the site: fastcgi-mono-server4 serving src/ behind nginx, both on 127.0.0.1.
# Usage: bash host/start.sh [port]   (default 8080; fastcgi listens on port+1000)
set -eu
cd "$(dirname "$0")/.."
PORT=${1:-8080}
FCGI_PORT=$((PORT + 1000))
SITE=$(pwd)/src
RUN=$(pwd)/host/run
mkdir -p "$RUN" src/users
[ -f src/bin/TelreLorWebAccess.dll ] || dotnet build src/TelreLorWebAccess.vbproj
sed -e "s#@SITE@#$SITE#g" -e "s#@RUN@#$RUN#g" -e "s#@PORT@#$PORT#g" -e "s#@FCGI_PORT@#$FCGI_PORT#g" \
    host/nginx.conf > "$RUN/nginx.conf"
export MONO_IOMAP=all
nohup fastcgi-mono-server4 /applications=/:"$SITE"/ /socket=tcp:127.0.0.1:$FCGI_PORT \
    > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
nginx -c "$RUN/nginx.conf"
echo "serving $SITE on http://127.0.0.1:$PORT/ (stop: bash host/stop.sh)"
