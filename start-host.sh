#!/usr/bin/env bash
# Builds the service and serves src/ with fastcgi-mono-server4 behind nginx, both on 127.0.0.1.
# Runs in the foreground; Ctrl-C (or SIGTERM) stops both. PORT (default 8080) is nginx's port.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
port=${PORT:-8080}
run="$root/.host"
mkdir -p "$run" /tmp/webhook-out
dotnet build "$root/src/ZenriNo.vbproj" -nologo -v q
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
  access_log $run/access.log;
  client_body_temp_path $run/body; proxy_temp_path $run/proxy; fastcgi_temp_path $run/fastcgi;
  uwsgi_temp_path $run/uwsgi; scgi_temp_path $run/scgi;
  server {
    listen 127.0.0.1:$port;
    root $root/src;
    location / {
      fastcgi_pass 127.0.0.1:9000;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
cd "$root/src"
export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$root/src"/ /socket=tcp:127.0.0.1:9000 &
fastcgi=$!
trap 'kill $fastcgi 2>/dev/null' EXIT
echo "Serving http://127.0.0.1:$port/WebhookService.svc/PostPayment (Ctrl-C stops)"
nginx -c "$run/nginx.conf"
