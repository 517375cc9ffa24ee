#!/usr/bin/env bash
# Builds and runs UI.ZenroVan.Web on this machine, all on 127.0.0.1: PostgreSQL on a fresh database,
# the SQL Server stand-in from stubs/, fastcgi-mono-server4 serving src/ and nginx in front of it.
#   bash run.sh test    build, start everything, run the tests, stop everything
#   bash run.sh start   build, start everything, print the page URLs (bash run.sh stop ends it)
set -eu
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=/tmp/zenrovan-run
WEB_PORT=8088 FCGI_PORT=9088 PG_PORT=55432 TDS_PORT=1433
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)

build() {
    for p in src/UIZenroVanWeb.vbproj stubs/TdsStandIn.vbproj "$@"; do
        dotnet build "$ROOT/$p" -nologo -v q -clp:ErrorsOnly
    done
}

wait_port() { for _ in $(seq 60); do (echo > "/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 1; done; echo "port $1 did not open" >&2; return 1; }

start() {
    stop
    rm -rf "$RUN" && install -d -o postgres "$RUN" "$RUN/pg"
    su postgres -c "$PGBIN/initdb -D $RUN/pg -A trust -U postgres -E UTF8 --locale=C.UTF-8" > /dev/null
    su postgres -c "$PGBIN/pg_ctl -D $RUN/pg -l $RUN/pg.log -w -o '-p $PG_PORT -k $RUN -c listen_addresses=127.0.0.1' start" > /dev/null
    local psql="psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $PG_PORT -U postgres"
    $psql -c "CREATE DATABASE zenrovan"
    $psql -d zenrovan -f "$ROOT/src/App_Data/schema.sql"
    $psql -d zenrovan -v y=$(( $(date +%Y) - 1911 )) -f "$ROOT/src/App_Data/data.sql"
    dotnet "$ROOT/stubs/bin/TdsStandIn.dll" $TDS_PORT "Host=127.0.0.1;Port=$PG_PORT;Username=postgres;Database=zenrovan" > "$RUN/standin.log" 2>&1 &
    echo $! > "$RUN/standin.pid"
    fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:$FCGI_PORT > "$RUN/fastcgi.log" 2>&1 &
    echo $! > "$RUN/fastcgi.pid"
    cat > "$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/body;
    fastcgi_temp_path $RUN/fastcgi;
    server {
        listen 127.0.0.1:$WEB_PORT;
        root $ROOT/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
CONF
    nginx -c "$RUN/nginx.conf"
    wait_port $TDS_PORT && wait_port $FCGI_PORT && wait_port $WEB_PORT
}

stop() {
    [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
    for p in fastcgi standin; do [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true; done
    [ -f "$RUN/pg/postmaster.pid" ] && su postgres -c "$PGBIN/pg_ctl -D $RUN/pg -m fast stop" > /dev/null || true
    return 0
}

case "${1:-}" in
    test)
        build tests/UIZenroVanWeb.Tests.vbproj
        start
        trap stop EXIT
        mono "$ROOT/tests/bin/UIZenroVanWeb.Tests.exe" "http://127.0.0.1:$WEB_PORT/"
        ;;
    start)
        build
        start
        echo "http://127.0.0.1:$WEB_PORT/FrmActAccSubjectKind.aspx"
        echo "http://127.0.0.1:$WEB_PORT/FrmUnPassData.aspx"
        ;;
    stop) stop ;;
    *) echo "usage: bash run.sh test|start|stop" >&2; exit 2 ;;
esac
