#!/bin/sh
# Starts TEDEF on this machine: the stand-in database (stubs/db/start.sh), the web host
# fastcgi-mono-server4 serving 002_WebTEDEF/src, and nginx in front of it, all on 127.0.0.1.
# Run ./build.sh first.  "./start.sh stop" stops all three.
set -e
root=$(cd "$(dirname "$0")" && pwd)
web=$root/002_WebTEDEF/src
run=$root/.run
port=${TEDEF_PORT:-8080}
fcgi=${TEDEF_FCGI_PORT:-9091}

if [ "$1" = stop ]; then
    [ -s "$run/nginx.pid" ] && nginx -c "$run/nginx.conf" -p "$run" -s stop 2>/dev/null || true
    [ -s "$run/fastcgi.pid" ] && kill "$(cat "$run/fastcgi.pid")" 2>/dev/null || true
    rm -f "$run/fastcgi.pid"
    "$root/stubs/db/start.sh" stop
    exit 0
fi

mkdir -p "$run/nginx"
"$root/stubs/db/start.sh"

# The folders that the loading code works in, under the web root, emptied with the database.
rm -rf "$web/Archivos_Tedef" "$web/TmpFiles"
for d in Por_Procesar Comprimidos Descomprimidos Errores Log; do
    mkdir -p "$web/Archivos_Tedef/$d"
done
mkdir -p "$web/TmpFiles"

if [ ! -s "$run/fastcgi.pid" ] || ! kill -0 "$(cat "$run/fastcgi.pid")" 2>/dev/null; then
    (
        cd "$web"
        PATH=$root/stubs:$PATH MONO_IOMAP=all exec fastcgi-mono-server4 \
            /applications=/:"$web"/ /socket=tcp:127.0.0.1:$fcgi
    ) >"$run/fastcgi.log" 2>&1 &
    echo $! >"$run/fastcgi.pid"
fi

cat >"$run/nginx.conf" <<CONF
daemon on;
pid $run/nginx.pid;
error_log $run/nginx/error.log;
events { worker_connections 64; }
http {
    access_log $run/nginx/access.log;
    client_max_body_size 20m;
    client_body_temp_path $run/nginx/body;
    fastcgi_temp_path $run/nginx/fastcgi;
    proxy_temp_path $run/nginx/proxy;
    uwsgi_temp_path $run/nginx/uwsgi;
    scgi_temp_path $run/nginx/scgi;
    server {
        listen 127.0.0.1:$port;
        root $web;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_read_timeout 300;
            fastcgi_pass 127.0.0.1:$fcgi;
        }
    }
}
CONF
[ -s "$run/nginx.pid" ] && kill -0 "$(cat "$run/nginx.pid")" 2>/dev/null \
    && nginx -c "$run/nginx.conf" -p "$run" -s reload || nginx -c "$run/nginx.conf" -p "$run"

# The first request compiles the pages; wait for the login page.
i=0
until [ "$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$port/Login/Login.aspx")" = 200 ]; do
    i=$((i + 1))
    if [ $i -gt 120 ]; then
        echo "TEDEF no respondio; ver $run/fastcgi.log" >&2
        exit 1
    fi
    sleep 1
done
echo "TEDEF: http://127.0.0.1:$port/"
echo "Ingreso de prueba: RUC 20100000001, clave clave123"
