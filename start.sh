#!/bin/bash
# Starts the site: the SQL Server stand-in, then fastcgi-mono-server4 behind nginx, all on
# 127.0.0.1. Ports come from WEB_PORT (default 8080) and FASTCGI_PORT (default 9001); the
# database port from the connection string in src/Web.config. Run build.sh (or the README's
# test command) first. Stop with: ./start.sh stop
set -e
cd "$(dirname "$0")"
ROOT=$PWD
RUN=$ROOT/.run
WEB_PORT=${WEB_PORT:-8080}
FASTCGI_PORT=${FASTCGI_PORT:-9001}
DB_PORT=$(grep -oP 'Data Source=127\.0\.0\.1,\K[0-9]+' src/Web.config)
mkdir -p "$RUN"

stop() {
    [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
    for p in fastcgi standin; do
        [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true
        rm -f "$RUN/$p.pid"
    done
    sleep 1
}
stop
[ "$1" = "stop" ] && exit 0

wait_port() {
    for _ in $(seq 1 60); do
        (echo > "/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0
        sleep 1
    done
    echo "nothing answers on port $1" >&2
    exit 1
}

nohup dotnet stubs/SqlServerStandIn/bin/Release/net10.0/SqlServerStandIn.dll "$DB_PORT" "$RUN/carryover.db" db > "$RUN/standin.log" 2>&1 &
echo $! > "$RUN/standin.pid"
wait_port "$DB_PORT"

PATH=$ROOT/stubs:$PATH MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$ROOT/src/" \
    /socket=tcp:127.0.0.1:"$FASTCGI_PORT" /printlog=false > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
wait_port "$FASTCGI_PORT"

cat > "$RUN/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 64; }
http {
    access_log off;
    client_body_temp_path $RUN/nginx-body;
    fastcgi_temp_path $RUN/nginx-fastcgi;
    proxy_temp_path $RUN/nginx-proxy;
    uwsgi_temp_path $RUN/nginx-uwsgi;
    scgi_temp_path $RUN/nginx-scgi;
    server {
        listen 127.0.0.1:$WEB_PORT;
        root $ROOT/src;
        location / {
            fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
nginx -c "$RUN/nginx.conf"
wait_port "$WEB_PORT"

echo "Site started (logs in .run/):"
for page in "FrmCarryFun.aspx?MenuID=101" "FrmCarryFun.aspx?MenuID=102" FrmCarryOver.aspx FrmCarryReserve.aspx \
            "FrmPrint.aspx?MenuID=103" "FrmPrint09.aspx?MenuID=104"; do
    echo "  http://127.0.0.1:$WEB_PORT/$page"
done
