#!/usr/bin/env bash
# ./run.sh start  builds the page, lays out the site and serves it on http://127.0.0.1:8080 until stopped.
# ./run.sh test   the same, then runs the tests, then stops what it started.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
SITE=$ROOT/site
PIDS=()

stop() {
    for pid in "${PIDS[@]}"; do kill "$pid" 2>/dev/null || true; done
    wait 2>/dev/null || true
}

build() {
    dotnet build src/App.vbproj -nologo -v q
    dotnet build stubs/Login.vbproj -nologo -v q
    npm ci --no-audit --no-fund --silent
    mkdir -p "$SITE"/{bin,Documents/Temp,App_Data,Scripts,nginx/tmp}
    cp node_modules/jquery/dist/jquery.min.js node_modules/jquery-jcrop/js/jquery.Jcrop.min.js \
        node_modules/jquery-jcrop/css/jquery.Jcrop.min.css node_modules/jquery-jcrop/css/Jcrop.gif "$SITE/Scripts/"
    cp src/bin/Debug/net48/*.dll stubs/bin/Debug/net48/Login.dll "$SITE/bin/"
    cp src/Web.config stubs/Login.aspx "$SITE/"
}

database() {
    if ! pg_lsclusters -h 15 main | grep -q online; then
        pg_ctlcluster 15 main start
        PIDS+=("$(head -1 /var/lib/postgresql/15/main/postmaster.pid)")
    fi
    if [ -z "$(su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname = 'emr'\"")" ]; then
        su postgres -c "psql -qc \"CREATE ROLE emr LOGIN PASSWORD 'emr'\""
        su postgres -c "createdb -O emr emr"
    fi
    PGPASSWORD=emr psql -h 127.0.0.1 -U emr -d emr -q -v ON_ERROR_STOP=1 \
        -f src/App_Data/schema.sql -f src/App_Data/seed.sql
}

serve() {
    /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -w -d "$SITE/Documents" -u emrftp -P emrftp \
        >"$SITE/App_Data/ftp.log" 2>&1 &
    PIDS+=($!)
    fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:9000 >"$SITE/App_Data/mono.log" 2>&1 &
    PIDS+=($!)
    local t=$SITE/nginx/tmp
    cat >"$SITE/nginx/nginx.conf" <<CONF
daemon off;
user root;
pid $SITE/nginx/nginx.pid;
error_log $SITE/nginx/error.log;
events {}
http {
    access_log off;
    client_max_body_size 20m;
    client_body_temp_path $t/body; fastcgi_temp_path $t/fastcgi; proxy_temp_path $t/proxy;
    uwsgi_temp_path $t/uwsgi; scgi_temp_path $t/scgi;
    server {
        listen 127.0.0.1:8080;
        root $SITE;
        location / {
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
    nginx -p "$SITE/nginx" -c "$SITE/nginx/nginx.conf" &
    PIDS+=($!)
    for _ in $(seq 120); do
        curl -sf -o /dev/null http://127.0.0.1:8080/Login.aspx && return 0
        sleep 1
    done
    echo "the site did not answer on http://127.0.0.1:8080" >&2
    return 1
}

trap stop EXIT
case "${1:-}" in
    start)
        build; database; serve
        echo "Serving http://127.0.0.1:8080/Login.aspx?UserCode=DOC1 (Ctrl+C stops)"
        wait ;;
    test)
        build; database; serve
        EMR_URL=http://127.0.0.1:8080 EMR_SITE=$SITE dotnet test tests/Tests.vbproj ;;
    *)
        echo "usage: ./run.sh start | test" >&2; exit 2 ;;
esac
