#!/usr/bin/env bash
# Builds the site and starts PostgreSQL, the SQL Server stand-in and the web host (nginx + fastcgi-mono-server4).
# Settings: SELTEZA_RUN (state folder), SELTEZA_PORT (web port), PG_PORT, STANDIN_PORT (must match src/web.config).
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
run=${SELTEZA_RUN:-/tmp/selteza}
web_port=${SELTEZA_PORT:-8080}
pg_port=${PG_PORT:-55432}
standin_port=${STANDIN_PORT:-1433}
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
mkdir -p "$run"

dotnet build "$top/src/UISelteZaWeb.vbproj" -v q -nologo
dotnet build "$top/stubs/SqlServerStandIn/SqlServerStandIn.vbproj" -c Release -v q -nologo -o "$run/standin"

if [ ! -d "$run/pg" ]; then
  mkdir -p "$run/pg" && chown postgres "$run/pg"
  su postgres -c "$pgbin/initdb -D $run/pg -A trust -U postgres -E UTF8 --locale=C.UTF-8" > "$run/initdb.log"
fi
su postgres -c "$pgbin/pg_ctl -D $run/pg -o '-p $pg_port -k /tmp -c listen_addresses=127.0.0.1' -l $run/pg/server.log -w start" > /dev/null
if ! psql -h 127.0.0.1 -p "$pg_port" -U postgres -tAc "select 1 from pg_database where datname='selteza'" | grep -q 1; then
  psql -h 127.0.0.1 -p "$pg_port" -U postgres -qc "create database selteza"
  for f in schema accounting files menus; do
    psql -h 127.0.0.1 -p "$pg_port" -U postgres -d selteza -q -v ON_ERROR_STOP=1 -f "$top/db/$f.sql"
  done
fi

nohup dotnet "$run/standin/SqlServerStandIn.dll" "$standin_port" "Host=127.0.0.1;Port=$pg_port;Username=postgres;Database=selteza" > "$run/standin.log" 2>&1 &
echo $! > "$run/standin.pid"

cat > "$run/nginx.conf" <<CONF
daemon on;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log $run/nginx-access.log;
  client_max_body_size 20m;
  server {
    listen 127.0.0.1:$web_port;
    root $top/src;
    location / {
      index FrmSearch.aspx;
      fastcgi_pass 127.0.0.1:9${web_port: -3};
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
MONO_IOMAP=all nohup fastcgi-mono-server4 --applications=/:"$top/src" --socket=tcp:127.0.0.1:9${web_port: -3} > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$run/nginx.conf"

for i in $(seq 1 60); do
  grep -q listening "$run/standin.log" 2>/dev/null && curl -s -o /dev/null "http://127.0.0.1:$web_port/SignIn.axd" && break
  sleep 1
done
echo "site: http://127.0.0.1:$web_port/FrmSearch.aspx?MenuID=1601 (sign in at http://127.0.0.1:$web_port/SignIn.axd)"
