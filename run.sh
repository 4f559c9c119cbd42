#!/bin/bash
# ./run.sh       installs what is missing, loads the data, builds and serves the report until stopped
# ./run.sh test  the same with the site in the background, then runs the tests and stops it
set -e
cd "$(dirname "$0")"
root=$PWD
work=$root/.run
packages="mono-fastcgi-server4 nginx-light postgresql"

missing=$(for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing
fi

read -r pg_version pg_cluster _ pg_status _ pg_data _ < <(pg_lsclusters -h | head -1)
if [ "$pg_status" != online ]; then
    pg_ctlcluster "$pg_version" "$pg_cluster" start
    pg_pid=$(head -1 "$pg_data/postmaster.pid")
fi
runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 <<'SQL'
SELECT 'CREATE ROLE reports LOGIN PASSWORD ''reports''' WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'reports') \gexec
DROP DATABASE IF EXISTS reports WITH (FORCE);
CREATE DATABASE reports OWNER reports;
SQL
runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 -d reports -c 'SET ROLE reports' -f - < src/App_Data/orders.sql

dotnet build src/App.vbproj --nologo -v q

mkdir -p "$work"
cat > "$work/nginx.conf" <<CONF
pid $work/nginx.pid;
error_log $work/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        location /Reports/ {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
fastcgi-mono-server4 /applications=/Reports:"$root/src" /socket=tcp:127.0.0.1:9000 &
pids=$!
nginx -c "$work/nginx.conf" -g 'daemon off;' &
pids="$pids $! $pg_pid"
# PostgreSQL shuts down after the kill returns: wait for it, so that a next run finds it down.
trap 'kill $pids 2>/dev/null; while [ -n "$pg_pid" ] && kill -0 "$pg_pid" 2>/dev/null; do sleep 1; done' EXIT
url=http://127.0.0.1:8080/Reports/CrossTab.aspx
echo "Serving $url"

if [ "$1" != test ]; then
    wait
    exit
fi
for i in $(seq 120); do
    curl -sf -o /dev/null "$url" && break
    sleep 1
done
dotnet test tests/ReportTests.vbproj --nologo
