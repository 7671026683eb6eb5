#!/usr/bin/env bash
# Stops what host/start.sh started.
cd "$(dirname "$0")/.."
RUN=$(pwd)/host/run
[ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop
[ -f "$RUN/fastcgi.pid" ] && kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null
rm -f "$RUN/fastcgi.pid"
exit 0
