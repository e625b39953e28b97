#!/usr/bin/env bash
# Stops what run/start.sh started.
run=${SELTEZA_RUN:-/tmp/selteza}
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
[ -f "$run/nginx.pid" ] && nginx -c "$run/nginx.conf" -s stop 2>/dev/null
for p in fastcgi standin; do [ -f "$run/$p.pid" ] && kill "$(cat "$run/$p.pid")" 2>/dev/null; rm -f "$run/$p.pid"; done
pkill -f "fastcgi-mono-server4.exe --applications=/:" 2>/dev/null
[ -d "$run/pg" ] && su postgres -c "$pgbin/pg_ctl -D $run/pg -m fast stop" > /dev/null 2>&1
true
