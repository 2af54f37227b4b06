#!/usr/bin/env bash
# WeiXin's two commands:
#   bash site.sh start   installs what is missing, builds, starts the site at http://127.0.0.1:8080/login.aspx
#   bash site.sh test    the same, then runs the tests against it and stops it again
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/.run

install_missing() {
    local missing="" p
    for p in mono-complete mono-fastcgi-server4 nginx-light python3-aiosmtpd curl; do
        dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"
    done
    if [ -n "$missing" ]; then
        apt-get update
        DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
    fi
}

stop_site() {
    local f
    for f in "$RUN"/*.pid; do
        [ -f "$f" ] || continue
        kill "$(cat "$f")" 2>/dev/null || true
        rm -f "$f"
    done
    sleep 1
}

# background NAME COMMAND...: runs a service, its output in .run/NAME.log
background() {
    local name=$1
    shift
    setsid "$@" >"$RUN/$name.log" 2>&1 </dev/null &
    echo $! >"$RUN/$name.pid"
}

wait_for() {
    local i
    for i in $(seq 1 120); do
        curl -sf -o /dev/null "$1" && return 0
        sleep 1
    done
    echo "no answer from $1" >&2
    return 1
}

start_site() {
    stop_site
    mkdir -p "$RUN/nginx"
    cat >"$RUN/nginx/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/nginx;
    server {
        listen 127.0.0.1:8080;
        root $ROOT/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
    background sqlserver mono "$ROOT/stubs/SqlServer/bin/SqlServer.exe" "$ROOT/src/App_Data/WeiXin.sql" "$ROOT/stubs/SqlServer/demo.sql"
    rm -rf "$RUN/mail"
    background mail /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$RUN/mail"
    rm -rf "$RUN/wechat"
    mkdir -p "$RUN/wechat"
    cp "$ROOT/stubs/WeiXinApi/account.json" "$RUN/wechat/"
    background wechat mono "$ROOT/stubs/WeiXinApi/bin/WeiXinApi.exe" "$RUN/wechat"
    MONO_IOMAP=all background fastcgi fastcgi-mono-server4 "/applications=/:$ROOT/src" /socket=tcp:127.0.0.1:9000
    nginx -p "$RUN/nginx/" -c "$RUN/nginx/nginx.conf"
    wait_for http://127.0.0.1:8080/Default.aspx
    echo "WeiXin: http://127.0.0.1:8080/login.aspx"
}

build() {
    local project
    for project in "$@" stubs/SqlServer/SqlServer.vbproj stubs/WeiXinApi/WeiXinApi.vbproj; do
        dotnet build "$ROOT/$project" -nologo -v quiet
    done
}

install_missing
case "${1:-}" in
    start)
        build src/WeiXin.vbproj
        start_site
        ;;
    test)
        build tests/WeiXin.Tests/WeiXin.Tests.vbproj
        trap stop_site EXIT
        start_site
        packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
        status=0
        mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
            "$ROOT/tests/WeiXin.Tests/bin/WeiXin.Tests.dll" | tee "$RUN/tests.log" || status=$?
        sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$RUN/tests.log" |
            while read -r total errors failed skipped; do
                echo "tests: $((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"
            done
        exit $status
        ;;
    *)
        echo "usage: bash site.sh start|test" >&2
        exit 2
        ;;
esac
