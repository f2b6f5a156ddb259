#!/usr/bin/env bash
# Builds the library into web/bin, starts MariaDB with db/ loaded, the mail servers, slapd (db/start-slapd.sh), the WebDAV servers and the cloud storage servers, and serves web/ through
# mono-fastcgi-server4 behind nginx on http://127.0.0.1:8080/ (the remoting gateway is /gateway.aspx).
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
export MONO_IOMAP=all
dotnet build src/GALTEVIOFramework.vbproj -o web/bin -v q -nologo
bash db/start-mariadb.sh
bash mail/start-mail.sh
bash db/start-slapd.sh
bash stubs/start-webdav.sh
bash stubs/start-cloud.sh
mkdir -p .data/web
# Only the servers this script started before are stopped, by the process ids it recorded.
if [ -f .data/web/fastcgi.pid ]; then
    pid=$(cat .data/web/fastcgi.pid)
    kill "$pid" 2>/dev/null && while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
fi
nohup fastcgi-mono-server4 /applications=/:"$root/web" /socket=tcp:127.0.0.1:9000 /loglevels=Error > .data/web/fastcgi.log 2>&1 &
echo $! > .data/web/fastcgi.pid
cat > .data/web/nginx.conf <<CONF
daemon on;
pid $root/.data/web/nginx.pid;
error_log $root/.data/web/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $root/.data/web;
  server {
    listen 127.0.0.1:8080;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME $root/web\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
[ -f .data/web/nginx.pid ] && kill "$(cat .data/web/nginx.pid)" 2>/dev/null || true
sleep 0.5
nginx -c "$root/.data/web/nginx.conf"
echo "serving http://127.0.0.1:8080/gateway.aspx"
