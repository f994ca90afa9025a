#!/usr/bin/env bash
# Builds the site and serves it on http://127.0.0.1:8080 until stopped (Ctrl+C).
# "bash run.sh test" serves it on a freshly loaded database, runs the tests in tests/ and stops.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
run=$root/.run
mkdir -p "$run"

dotnet build src/App.vbproj -nologo -v q
npm install --prefix src --no-audit --no-fund

service postgresql start
db() { (cd / && su postgres -c "psql -qtA -c \"$1\""); }
[ "${1:-}" = test ] && db "DROP DATABASE IF EXISTS labresult"
[ -n "$(db "SELECT 1 FROM pg_roles WHERE rolname = 'labresult'")" ] || db "CREATE ROLE labresult LOGIN PASSWORD 'labresult'"
if [ -z "$(db "SELECT 1 FROM pg_database WHERE datname = 'labresult'")" ]; then
    db "CREATE DATABASE labresult OWNER labresult"
    PGPASSWORD=labresult psql -q -h 127.0.0.1 -U labresult -d labresult -v ON_ERROR_STOP=1 -f db/schema.sql
fi

cat > "$run/nginx.conf" <<EOF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/body;
    fastcgi_temp_path $run/fastcgi;
    server {
        listen 127.0.0.1:8080;
        root $root/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9001;
        }
    }
}
EOF
trap 'kill $(jobs -p) 2>/dev/null' EXIT
nginx -c "$run/nginx.conf" &
# Mono compiles the page's VB markup with the vbnc stand-in in stubs/.
PATH="$root/stubs:$PATH" fastcgi-mono-server4 --applications=/:"$root/src" --socket=tcp:127.0.0.1:9001 &
if [ "${1:-}" = test ]; then
    until curl -sf -o /dev/null http://127.0.0.1:8080/LabResult/TestMapping.aspx; do sleep 1; done
    dotnet test tests -nologo
else
    echo "Serving http://127.0.0.1:8080/LabResult/TestMapping.aspx"
    wait
fi
