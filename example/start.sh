#!/usr/bin/env bash
# Builds the example site and serves it on http://127.0.0.1:${PORT:-8080}/default.aspx through nginx and
# fastcgi-mono-server4 (shared/DESIGN.md). Stops with Ctrl-C, or a kill of the pids it prints.
set -e
here="$(cd "$(dirname "$0")" && pwd)"
port="${PORT:-8080}"; fcgi="${FCGI_PORT:-9001}"
dotnet build "$here/App_Code.vbproj"
run="$(mktemp -d)"; mkdir -p "$run/tmp"
cat > "$run/nginx.conf" <<CONF
daemon off; pid $run/nginx.pid; error_log $run/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/tmp; fastcgi_temp_path $run/tmp; proxy_temp_path $run/tmp; uwsgi_temp_path $run/tmp; scgi_temp_path $run/tmp;
  server {
    listen 127.0.0.1:$port;
    location /javascript/ { alias /usr/share/javascript/; }
    location / {
      root $here; fastcgi_pass 127.0.0.1:$fcgi; include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO ""; fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$here" /socket=tcp:127.0.0.1:$fcgi & fpid=$!
nginx -c "$run/nginx.conf" -p "$run" & npid=$!
trap 'kill $fpid $npid 2>/dev/null' EXIT INT TERM
echo "serving http://127.0.0.1:$port/default.aspx (pids $fpid $npid)"
wait
