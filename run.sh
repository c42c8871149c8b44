#!/usr/bin/env bash
# ./run.sh start: serves the web service at http://127.0.0.1:8080/WebService.asmx until stopped.
# ./run.sh test: starts it the same way, runs the tests against it, then stops it.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
run=$(mktemp -d /tmp/backend.XXXXXX)
chmod 755 "$run"

missing=$(for p in mono-complete mono-fastcgi-server4 nginx-light postgresql; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
    apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -yq $missing
fi

# PostgreSQL stands in for the Oracle server, on its own data folder and port (Web.config's "BD").
pg=$(ls -d /usr/lib/postgresql/*/bin | tail -1)
stop() {
    kill $(jobs -p) 2>/dev/null || true
    su postgres -c "$pg/pg_ctl -D $run/pg -m fast stop" >/dev/null 2>&1 || true
    rm -rf "$run"
}
trap stop EXIT
trap "exit 1" INT TERM
mkdir "$run/pg" && chown postgres "$run/pg"
su postgres -c "$pg/initdb -D $run/pg -A trust -U postgres" >/dev/null
su postgres -c "$pg/pg_ctl -D $run/pg -o '-h 127.0.0.1 -p 55432 -k $run/pg' -l $run/pg/log -w start" >/dev/null
psql -q -h 127.0.0.1 -p 55432 -U postgres -v ON_ERROR_STOP=1 -f src/App_Data/schema.sql

dotnet build src/App.vbproj -nologo -clp:ErrorsOnly

# The ASP.NET host: Mono's FastCGI server behind nginx.
fastcgi-mono-server4 /applications=/:$root/src /socket=tcp:127.0.0.1:9000 >"$run/fastcgi.log" 2>&1 &
cat >"$run/nginx.conf" <<CONF
daemon off;
user root;
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/body;
    fastcgi_temp_path $run/fastcgi;
    server {
        listen 127.0.0.1:8080;
        location / {
            root $root/src;
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
        }
    }
}
CONF
nginx -c "$run/nginx.conf" &
url=http://127.0.0.1:8080/WebService.asmx
for i in $(seq 60); do curl -sf "$url?WSDL" >/dev/null && break; sleep 1; done

if [ "${1:-}" = test ]; then
    dotnet test tests -nologo
else
    echo "Serving $url"
    wait
fi
