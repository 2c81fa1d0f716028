#!/usr/bin/env bash
# Builds the board, starts PostgreSQL (creating the database and its table where missing) and
# serves the application at http://127.0.0.1:8080/ with fastcgi-mono-server4 behind nginx until
# stopped. "bash start.sh test" runs the tests against it instead, then stops what it started.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all APP_ROOT=$PWD
dotnet build src/App.vbproj -c Release -nologo -v q

stop=
pg_ctlcluster 15 main status >/dev/null || { pg_ctlcluster 15 main start; stop="pg_ctlcluster 15 main stop"; }
trap '$stop' EXIT
pg() { su postgres -c "psql -tAc \"$1\""; }
[ "$(pg "SELECT 1 FROM pg_roles WHERE rolname = 'discharge'")" = 1 ] || pg "CREATE ROLE discharge LOGIN PASSWORD 'discharge'"
[ "$(pg "SELECT 1 FROM pg_database WHERE datname = 'discharge'")" = 1 ] || pg "CREATE DATABASE discharge OWNER discharge"
PGPASSWORD=discharge psql -h 127.0.0.1 -U discharge -d discharge -q -f db/schema.sql

run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off;
user root;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $PWD;
        location / {
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
fastcgi-mono-server4 /applications=/:"$PWD"/ /socket=tcp:127.0.0.1:9000 &
nginx -p "$run" -c "$run/nginx.conf" &
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$run"; $stop' EXIT

for _ in {1..60}; do curl -sf -o /dev/null http://127.0.0.1:8080/stubs/signin.aspx && break; sleep 1; done
echo "Serving http://127.0.0.1:8080/src/ip_dischargerequisition.aspx"
if [ "${1:-}" = test ]; then
    dotnet test tests
else
    wait
fi
