#!/bin/bash
# Hosts an ASP.NET site folder on http://127.0.0.1:PORT/ under fastcgi-mono-server4 (on PORT+1000)
# behind nginx, until stopped. Usage: bash scripts/serve-site.sh SITE_DIR PORT
set -e
site=$(cd "$1" && pwd)
port=$2
tmp=$(mktemp -d)
cat > "$tmp/nginx.conf" <<EOF
daemon off;
master_process off;
pid $tmp/nginx.pid;
events {}
http {
  access_log off;
  client_body_temp_path $tmp/body;
  fastcgi_temp_path $tmp/fastcgi;
  proxy_temp_path $tmp/proxy;
  uwsgi_temp_path $tmp/uwsgi;
  scgi_temp_path $tmp/scgi;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$((port + 1000));
    }
  }
}
EOF
fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$((port + 1000)) &
trap "kill $! 2>/dev/null; rm -rf '$tmp'" EXIT
echo "Serving $site on http://127.0.0.1:$port/"
nginx -p "$tmp" -e "$tmp/error.log" -c "$tmp/nginx.conf"
