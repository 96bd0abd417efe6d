#!/bin/bash
# Installs what the page needs, starts MariaDB with its database, builds src/ and serves it with
# fastcgi-mono-server4 behind nginx at http://127.0.0.1:8080/ReasonText.aspx. Run again, it restarts them.
set -e
cd "$(dirname "$0")"
root=$PWD
run=$root/.run
if ! command -v fastcgi-mono-server4 >/dev/null || ! command -v mariadb >/dev/null || ! command -v nginx >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends mono-fastcgi-server4 mariadb-server nginx-light curl
fi

service mariadb start
mariadb <<'SQL'
CREATE DATABASE IF NOT EXISTS pos CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'pos'@'127.0.0.1' IDENTIFIED BY 'pos';
GRANT ALL ON pos.* TO 'pos'@'127.0.0.1';
SQL
mariadb pos < db/schema.sql

dotnet build src/App.vbproj -nologo -v q

mkdir -p "$run"
for f in "$run"/*.pid; do
    [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null || true
    rm -f "$f"
done
sleep 1

PATH="$root/stubs:$PATH" nohup fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9123 \
    >"$run/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"

cat >"$run/nginx.conf" <<NGINX
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $root/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:9123;
        }
    }
}
NGINX
nginx -c "$run/nginx.conf"

# The first request compiles the page; wait for it.
for n in $(seq 1 60); do
    curl -sf -o /dev/null http://127.0.0.1:8080/ReasonText.aspx && exit 0
    sleep 2
done
echo "the page does not answer; see $run/fastcgi.log" >&2
exit 1
