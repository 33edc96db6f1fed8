#!/usr/bin/env bash
# Starts the back end: builds it when a source is newer than the build, creates the data folders,
# starts the DORLEMEX service stand-in, fastcgi-mono-server4 on the web root (MONO_IOMAP=all) and
# nginx on 127.0.0.1:$PORT. Ctrl-C stops what it started.
# Settings (environment): PORT (8080), WEB_ROOT (src), DATA_DIR (/tmp/obtavia, the folder the
# Web.config paths live under), SERVICE_PORT (8081; 0 starts no service), SERVICE_DATA.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
PORT=${PORT:-8080}
WEB_ROOT=${WEB_ROOT:-$here/src}
DATA_DIR=${DATA_DIR:-/tmp/obtavia}
SERVICE_PORT=${SERVICE_PORT:-8081}
SERVICE_DATA=${SERVICE_DATA:-$here/stubs/DorlemexService/service-data.json}
FCGI_PORT=$((PORT + 1000))
service_exe=$here/stubs/DorlemexService/bin/Debug/net48/DorlemexService.exe

if [ ! -f "$here/src/bin/ObtaVia.dll" ] || [ -n "$(find "$here/src" "$here/stubs" -name '*.vb' -newer "$here/src/bin/ObtaVia.dll" -not -path '*/obj/*' | head -1)" ]; then
  dotnet build "$here/src/ObtaVia.vbproj" -nologo -v q
fi
if [ "$SERVICE_PORT" != 0 ] && { [ ! -f "$service_exe" ] || [ -n "$(find "$here/stubs/DorlemexService" -name '*.vb' -newer "$service_exe" | head -1)" ]; }; then
  dotnet build "$here/stubs/DorlemexService/DorlemexService.vbproj" -nologo -v q
fi

mkdir -p "$DATA_DIR"/{dav/active,dav/archive,attach/attachments,review/reviews,temp,logs}
run=$(mktemp -d)
pids=()
stop() { trap - INT TERM EXIT; kill "${pids[@]}" 2>/dev/null || true; wait 2>/dev/null || true; rm -rf "$run"; }
trap stop INT TERM EXIT

if [ "$SERVICE_PORT" != 0 ]; then
  mono "$service_exe" --port "$SERVICE_PORT" --data "$SERVICE_DATA" >>"$DATA_DIR/logs/service.log" 2>&1 &
  pids+=($!)
fi
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$WEB_ROOT" /socket=tcp:127.0.0.1:$FCGI_PORT >>"$DATA_DIR/logs/fastcgi.log" 2>&1 &
pids+=($!)
cat >"$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
  access_log off;
  client_max_body_size 0;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  proxy_temp_path $run/proxy;
  uwsgi_temp_path $run/uwsgi;
  scgi_temp_path $run/scgi;
  server {
    listen 127.0.0.1:$PORT;
    root $WEB_ROOT;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_buffering off;
    }
  }
}
CONF
nginx -c "$run/nginx.conf" &
pids+=($!)
echo "Serving $WEB_ROOT on http://127.0.0.1:$PORT/ (Ctrl-C stops)"
wait -n "${pids[@]}" || true
