#!/bin/bash
# Starts the site: PostgreSQL (creating the database from src/Shopaid.sql when it is missing),
# fastcgi-mono-server4 and nginx, so that the page answers at http://127.0.0.1:8080/src/Vellelia.aspx.
# Run as root on Debian 12 with the packages that .ci/run installs.
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=/tmp/vellelia
mkdir -p "$RUN"

pg_lsclusters -h | grep -q online || pg_ctlcluster "$(pg_lsclusters -h | awk 'NR == 1 { print $1 }')" main start
if ! su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'shopaid'\"" | grep -q 1; then
    su postgres -c "psql -qc \"CREATE ROLE shopaid LOGIN PASSWORD 'shopaid'\" && createdb -O shopaid shopaid"
    PGPASSWORD=shopaid psql -h 127.0.0.1 -U shopaid -d shopaid -q -v ON_ERROR_STOP=1 -f "$ROOT/src/Shopaid.sql"
fi

dotnet build "$ROOT/src" -v q -nologo

[ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s quit 2>/dev/null || true
pkill -f "fastcgi-mono-server4.exe /applications=" || true
sleep 1
cd "$RUN"
PATH="$ROOT/stubs:$PATH" MONO_IOMAP=all nohup fastcgi-mono-server4 "/applications=/:$ROOT" /socket=tcp:127.0.0.1:9000 > "$RUN/fastcgi.log" 2>&1 &
cat > "$RUN/nginx.conf" <<CONF
user root;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $ROOT;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
nginx -c "$RUN/nginx.conf"
for i in $(seq 30); do (exec 3<>/dev/tcp/127.0.0.1/9000) 2>/dev/null && break; sleep 1; done
echo "http://127.0.0.1:8080/src/Vellelia.aspx"
