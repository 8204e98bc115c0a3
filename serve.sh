#!/bin/bash
# Serves an ASP.NET site folder on http://127.0.0.1:PORT/ through Debian's fastcgi-mono-server4
# behind nginx, until it is stopped (Ctrl-C or a signal).
# Usage: ./serve.sh SITE_FOLDER PORT
set -e
if [ $# -ne 2 ]; then echo "usage: $0 SITE_FOLDER PORT" >&2; exit 2; fi
site=$(readlink -f "$1")
port=$2
run=$(mktemp -d)
cleanup() { kill $(jobs -p) 2>/dev/null || true; wait 2>/dev/null || true; rm -rf "$run"; }
trap cleanup EXIT
trap 'exit 0' INT TERM
cat > "$run/nginx.conf" <<CONF
daemon off;
user $(id -un);
pid $run/nginx.pid;
error_log stderr;
events {}
http {
  access_log off;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_index Default.aspx;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass unix:$run/fastcgi.sock;
    }
  }
}
CONF
# The sites join paths with backslashes: MONO_IOMAP lets them stand.
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$site" --socket=unix --filename="$run/fastcgi.sock" &
nginx -p "$run" -c "$run/nginx.conf" &
wait -n
