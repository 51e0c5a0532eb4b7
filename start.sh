#!/usr/bin/env bash
# Installs what is missing, builds the page, starts MariaDB (port 3307) and the web host (port 8080) on 127.0.0.1
# in the background, and prints the page's URL. Data and logs stay in .run/.
set -euo pipefail
ROOT="$(cd "$(dirname "$0")" && pwd)"
RUN="$ROOT/.run"
WEB_PORT=8080 DB_PORT=3307 FCGI_PORT=9000

if ! command -v curl >/dev/null || ! command -v fastcgi-mono-server4 >/dev/null || ! command -v mariadbd >/dev/null || ! command -v nginx >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq curl mono-devel mono-fastcgi-server4 nginx-light mariadb-server >/dev/null
fi
dotnet build "$ROOT/src/App.vbproj" -nologo -v q

mkdir -p "$RUN"
if [ ! -d "$RUN/db" ]; then
  mariadb-install-db --datadir="$RUN/db" --user=root --auth-root-authentication-method=normal >/dev/null 2>&1
  NEW_DB=1
fi
if ! mariadb-admin --socket="$RUN/db/sock" ping >/dev/null 2>&1; then
  mariadbd --datadir="$RUN/db" --user=root --socket="$RUN/db/sock" --port=$DB_PORT --bind-address=127.0.0.1 \
    --pid-file="$RUN/db/mariadb.pid" >"$RUN/mariadb.log" 2>&1 &
  for _ in $(seq 60); do mariadb-admin --socket="$RUN/db/sock" ping >/dev/null 2>&1 && break; sleep 1; done
fi
if [ "${NEW_DB:-0}" = 1 ]; then
  for db in inventory inventory_hq; do
    mariadb --socket="$RUN/db/sock" -e "CREATE DATABASE $db CHARACTER SET utf8mb4"
    mariadb --socket="$RUN/db/sock" $db < "$ROOT/src/schema.sql"
  done
fi

if [ ! -f "$RUN/fastcgi.pid" ] || ! kill -0 "$(cat "$RUN/fastcgi.pid")" 2>/dev/null; then
  MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI_PORT \
    >"$RUN/fastcgi.log" 2>&1 &
  echo $! >"$RUN/fastcgi.pid"
fi
mkdir -p "$RUN/nginx"
cat >"$RUN/nginx.conf" <<CONF
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/nginx/body;
  fastcgi_temp_path $RUN/nginx/fastcgi;
  proxy_temp_path $RUN/nginx/proxy;
  uwsgi_temp_path $RUN/nginx/uwsgi;
  scgi_temp_path $RUN/nginx/scgi;
  server {
    listen 127.0.0.1:$WEB_PORT;
    root $ROOT/src;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
if [ ! -f "$RUN/nginx/nginx.pid" ] || ! kill -0 "$(cat "$RUN/nginx/nginx.pid")" 2>/dev/null; then
  nginx -c "$RUN/nginx.conf"
fi
# The first request compiles the markup.
for _ in $(seq 120); do
  [ "$(curl -s -o /dev/null -w "%{http_code}" "http://127.0.0.1:$WEB_PORT/DocumentTemplate_EditMultiMaterials.aspx")" = 200 ] && break; sleep 1
done
echo "Open http://127.0.0.1:$WEB_PORT/DocumentTemplate_EditMultiMaterials.aspx?Action=2&DocumentID=<id>&DocumentShopID=<shop>&documentTypeID=<type>&TemplateID=<template>&TemplateShopID=<template shop>&InvenID=<inventory>&LangID=2"
