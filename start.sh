#!/usr/bin/env bash
# Starts the Radiology Result View at http://127.0.0.1:8080/PP/Login.aspx: PostgreSQL (its role, database and
# schema made when missing), the build, and Mono's FastCGI server behind nginx. Run again, it starts the site anew.
set -euo pipefail
top=$(cd "$(dirname "$0")" && pwd)
run=$top/.run
mkdir -p "$run"

pg_ctlcluster 15 main start 2>/dev/null || true
as_postgres() { runuser -u postgres -- psql -qtAc "$1"; }
[ "$(as_postgres "SELECT 1 FROM pg_roles WHERE rolname = 'radresult'")" = 1 ] || as_postgres "CREATE ROLE radresult LOGIN PASSWORD 'radresult'"
[ "$(as_postgres "SELECT 1 FROM pg_database WHERE datname = 'radresult'")" = 1 ] || as_postgres "CREATE DATABASE radresult OWNER radresult"
export PGPASSWORD=radresult
db() { psql -h 127.0.0.1 -U radresult -d radresult -qtA -v ON_ERROR_STOP=1 "$@"; }
[ "$(db -c "SELECT to_regclass('hospital')")" = hospital ] || db -f "$top/db/schema.sql"

(cd "$top" && npm install --no-audit --no-fund --silent)
mkdir -p "$top/src/jqueryui/js"
cp "$top/node_modules/jquery/jquery.js" "$top/src/jqueryui/js/jquery-1.9.0.js"
dotnet build "$top/src/App.vbproj" -nologo -v quiet

pkill -f fastcgi-mono-server4 || true
pkill -f 'nginx -c .*/\.run/nginx\.conf' || true
sleep 1
PATH="$top/stubs:$PATH" setsid fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000 >"$run/mono.log" 2>&1 &
cat >"$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $top/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
nginx -c "$run/nginx.conf"
for i in $(seq 60); do
    curl -sf -o /dev/null http://127.0.0.1:8080/PP/Login.aspx && { echo "Site started: http://127.0.0.1:8080/PP/Login.aspx"; exit 0; }
    sleep 2
done
echo "The site did not answer; see $run/mono.log and $run/nginx.log" >&2
exit 1
