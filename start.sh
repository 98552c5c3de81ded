#!/usr/bin/env bash
# Starts PostgreSQL, creates the role, database and schema when missing, builds the site and
# serves it on 127.0.0.1 (nginx in front of fastcgi-mono-server4) until stopped.
set -e
cd "$(dirname "$0")"
port=8080
fastcgi_port=9000
service postgresql start >/dev/null
sql() { runuser -u postgres -- psql -qtAc "$1"; }
[ -n "$(sql "SELECT 1 FROM pg_roles WHERE rolname = 'popup'")" ] || sql "CREATE ROLE popup LOGIN PASSWORD 'popup'"
[ -n "$(sql "SELECT 1 FROM pg_database WHERE datname = 'popup'")" ] || sql "CREATE DATABASE popup OWNER popup"
PGPASSWORD=popup psql -q -h 127.0.0.1 -U popup -d popup -f db/schema.sql
dotnet build -nologo -v q src/App.vbproj

run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log stderr;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$port;
        root $PWD/src;
        location / { include /etc/nginx/fastcgi.conf; fastcgi_pass 127.0.0.1:$fastcgi_port; }
    }
}
CONF
fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:$fastcgi_port &
pids=$!
nginx -p "$run" -c "$run/nginx.conf" -g 'daemon off;' &
pids="$pids $!"
trap 'kill $pids; wait; rm -rf "$run"' EXIT
trap exit INT TERM
until (exec 3<>/dev/tcp/127.0.0.1/$fastcgi_port) 2>/dev/null; do sleep 0.5; done
echo "Serving http://127.0.0.1:$port/loggedoutpopup.aspx"
wait
