#!/bin/bash
# Serves the site on 127.0.0.1:PORT (default 8080): fastcgi-mono-server4 behind nginx stand in for IIS.
# Usage: ./start.sh [PORT] [SITE folder, default site/]. Ctrl+C stops it.
set -e
cd "$(dirname "$0")"
PORT=${1:-8080}
SITE=$(realpath "${2:-site}")
[ -f "$SITE/bin/SierraWebApi.dll" ] || dotnet build src
mkdir -p "$SITE/App_Data" "$SITE/nginx"
[ -f "$SITE/App_Data/sierra.db" ] || sqlite3 "$SITE/App_Data/sierra.db" < "$SITE/schema.sql"
cat > "$SITE/nginx/nginx.conf" <<EOF
daemon off;
pid $SITE/nginx/nginx.pid;
events {}
http {
  access_log off;
  client_body_temp_path $SITE/nginx/body;
  fastcgi_temp_path $SITE/nginx/fastcgi;
  server {
    listen 127.0.0.1:$PORT;
    root $SITE;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$((PORT + 1));
    }
  }
}
EOF
trap 'kill $(jobs -p) 2>/dev/null; exit' INT TERM EXIT
fastcgi-mono-server4 /applications=/:"$SITE"/ /socket=tcp:127.0.0.1:$((PORT + 1)) &
nginx -e "$SITE/nginx/error.log" -c "$SITE/nginx/nginx.conf" &
wait
