#!/usr/bin/env bash
# Serves an ASP.NET site folder on 127.0.0.1:PORT with Debian's fastcgi-mono-server4 behind nginx.
# Usage: tools/serve.sh SITE_FOLDER PORT   (stops with Ctrl-C, or: kill the printed process group)
set -eu
site=$(cd "$1" && pwd); port=$2
run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run; fastcgi_temp_path $run; proxy_temp_path $run;
  uwsgi_temp_path $run; scgi_temp_path $run;
  server {
    listen 127.0.0.1:$port;
    root $site;
    index Default.aspx WebForm1.aspx;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_index Default.aspx;
      fastcgi_pass unix:$run/mono.sock;
    }
  }
}
CONF
trap 'kill 0' EXIT INT TERM
MONO_IOMAP=all fastcgi-mono-server4 --applications=/:"$site" --socket=unix --filename="$run/mono.sock" \
  > "$run/mono.log" 2>&1 &
for _ in $(seq 50); do [ -S "$run/mono.sock" ] && break; sleep 0.2; done
chmod 777 "$run/mono.sock"
nginx -c "$run/nginx.conf" &
wait
