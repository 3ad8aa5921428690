#!/usr/bin/env bash
# ./app.sh start: installs what is missing, builds, starts PostgreSQL, fastcgi-mono-server4 and nginx on 127.0.0.1:8080
#                 and serves the checklist page until stopped (Ctrl+C).
# ./app.sh test:  the same on a fresh database, then runs the tests in tests/ and stops what it started.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
run=$root/.run
pids=()

stop() {
    for pid in "${pids[@]}"; do kill "$pid" 2>/dev/null || true; done
}

install() {
    local packages="mono-devel mono-fastcgi-server4 nginx-light postgresql curl $*"
    if ! dpkg -s $packages >/dev/null 2>&1; then
        apt-get update -qq
        DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $packages >/dev/null
    fi
}

build() {
    dotnet build "$root/src/App.vbproj" -nologo -v q
    dotnet build "$root/stubs/LoginStub.vbproj" -nologo -v q
}

database() {
    local version data psql="runuser -u postgres -- psql -q -v ON_ERROR_STOP=1"
    version=$(ls /usr/lib/postgresql | sort -V | tail -n 1)
    data=/var/lib/postgresql/$version/main
    pg_lsclusters -h | grep -q "^$version main" || pg_createcluster "$version" main >/dev/null
    if ! pg_lsclusters -h | grep -q "^$version main .* online"; then
        pg_ctlcluster "$version" main start
        pids+=("$(head -n 1 "$data/postmaster.pid")")
    fi
    $psql -tc "SELECT 1 FROM pg_roles WHERE rolname = 'cas'" | grep -q 1 ||
        $psql -c "CREATE ROLE cas LOGIN PASSWORD 'cas'"
    [ "$1" = fresh ] && $psql -c "DROP DATABASE IF EXISTS cas"
    if ! $psql -tc "SELECT 1 FROM pg_database WHERE datname = 'cas'" | grep -q 1; then
        $psql -c "CREATE DATABASE cas OWNER cas"
        PGPASSWORD=cas psql -q -v ON_ERROR_STOP=1 -h localhost -U cas -d cas -f "$root/db/schema.sql"
    fi
}

site() {
    mkdir -p "$run"
    cat > "$run/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/body;
    server {
        listen 127.0.0.1:8080;
        root $root/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
    fastcgi-mono-server4 --applications=/:"$root/src" --socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1 &
    pids+=($!)
    nginx -c "$run/nginx.conf" -g 'daemon off;' &
    pids+=($!)
    for _ in $(seq 120); do
        curl -s -o /dev/null -f http://127.0.0.1:8080/Login.aspx && return 0
        sleep 1
    done
    echo "the site did not answer on 127.0.0.1:8080; see $run/fastcgi.log" >&2
    return 1
}

trap stop EXIT
case "${1:-}" in
    start)
        install; build; database keep; site
        echo "Serving http://127.0.0.1:8080/PreOperativeChecklist.aspx?Tbslno=1001&AdmitDate=16/12/2026%2010:30:00%20AM (Ctrl+C stops)"
        wait "${pids[-1]}";;
    test)
        install chromium; build; database fresh; site
        APP_LOG_FILE="$root/src/App_Data/Error.log" dotnet test "$root/tests" -nologo;;
    *)
        echo "usage: ./app.sh start|test" >&2; exit 2;;
esac
