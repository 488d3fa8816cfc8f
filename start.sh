#!/usr/bin/env bash
# Builds rdMetadata into web/bin and serves it: nginx on 127.0.0.1:RDMD_PORT (default 8480)
# hands each request to Mono's fastcgi-mono-server4 for the application root RDMD_ROOT
# (default web/). RDMD_BUILD=0 skips the build. "bash start.sh stop" stops both.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
root=$(cd "${RDMD_ROOT:-$here/web}" && pwd)
port=${RDMD_PORT:-8480}
run=/tmp/rdmd-$port

for name in nginx fastcgi; do
  if [ -f "$run/$name.pid" ]; then kill "$(cat "$run/$name.pid")" 2>/dev/null || true; rm -f "$run/$name.pid"; fi
done
[ "${1:-}" = stop ] && exit 0

[ "${RDMD_BUILD:-1}" = 0 ] || dotnet build "$here/stubs/rdMetadataHost/rdMetadataHost.vbproj" -nologo -v q
mkdir -p "$run"
cat > "$run/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  server {
    listen 127.0.0.1:$port;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME $root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass unix:$run/fastcgi.sock;
    }
  }
}
CONF
rm -f "$run/fastcgi.sock"
fastcgi-mono-server4 --applications=/:"$root" --socket=unix:"$run/fastcgi.sock" > "$run/fastcgi.log" 2>&1 < /dev/null &
echo $! > "$run/fastcgi.pid"
nginx -c "$run/nginx.conf" -p "$run"
for _ in $(seq 150); do
  [ "$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$port/")" = 502 ] || break
  sleep 0.2
done
echo "rdMetadata: http://127.0.0.1:$port/rdMetadata.aspx serving $root"
