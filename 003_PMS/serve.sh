#!/usr/bin/env bash
# Serves the pages on http://127.0.0.1:${PMS_WEB_PORT:-8080}/ with Debian's mono-fastcgi-server4
# behind nginx; build first (dotnet build 003_PMS/src/PMS.vbproj). "serve.sh stop" stops both.
set -euo pipefail
app=$(cd "$(dirname "$0")/src" && pwd)
run=/tmp/pms-web
port=${PMS_WEB_PORT:-8080}
mkdir -p "$run"
if [ -f "$run/nginx.pid" ]; then kill "$(cat "$run/nginx.pid")" "$(cat "$run/fastcgi.pid")" 2>/dev/null || true; rm -f "$run"/*.pid; fi
[ "${1:-}" = stop ] && exit 0
cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$port;
        root $app;
        index DefaultCockpit.aspx;
        location ~ \.aspx\$ {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$((port + 1));
        }
    }
}
CONF
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$app" /socket=tcp:127.0.0.1:$((port + 1)) > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$run/nginx.conf"
for _ in $(seq 50); do
  curl -sf -o /dev/null "http://127.0.0.1:$port/DefaultCockpit.aspx" && { echo "serving on http://127.0.0.1:$port/"; exit 0; }
  sleep 1
done
echo "the pages did not come up: see $run" >&2; exit 1
