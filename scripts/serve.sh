# Shared by start.sh and test.sh: installs what is missing, builds, and runs PostgreSQL, the mono
# FastCGI server and nginx on 127.0.0.1. Source it; each function takes the folder it keeps its state in.
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)

install_missing() {
    local need=()
    command -v mcs >/dev/null || need+=(mono-devel)
    command -v fastcgi-mono-server4 >/dev/null || need+=(mono-fastcgi-server4)
    [ -x /usr/sbin/nginx ] || need+=(nginx-light)
    ls -d /usr/lib/postgresql/*/bin >/dev/null 2>&1 || need+=(postgresql)
    if [ ${#need[@]} -gt 0 ]; then
        apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
    fi
    PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
}

build() {
    dotnet build "$ROOT/web/App.vbproj" -nologo -v q -clp:ErrorsOnly
}

# start_pg DATADIR PORT: a cluster of its own, created on first use, listening on 127.0.0.1 only.
start_pg() {
    local dir=$1 port=$2
    if [ ! -f "$dir/PG_VERSION" ]; then
        mkdir -p "$dir" && chown postgres "$dir" && chmod 700 "$dir"
        su postgres -s /bin/sh -c "$PGBIN/initdb -D '$dir' -U postgres --auth=trust" >/dev/null
    fi
    su postgres -s /bin/sh -c "$PGBIN/pg_ctl -D '$dir' -l '$dir/log' -w -o \"-p $port -k $dir -c listen_addresses=127.0.0.1\" start" >/dev/null
}

stop_pg() {
    su postgres -s /bin/sh -c "$PGBIN/pg_ctl -D '$1' -m fast -w stop" >/dev/null 2>&1 || true
}

# create_db PORT NAME: creates the database from db/ unless it exists already (it is never reset).
create_db() {
    local psql="psql -q -h 127.0.0.1 -p $1 -U postgres -v ON_ERROR_STOP=1"
    if [ -z "$($psql -tAc "SELECT 1 FROM pg_database WHERE datname='$2'")" ]; then
        $psql -c "CREATE DATABASE $2" && $psql -d "$2" -f "$ROOT/db/schema.sql" -f "$ROOT/db/seed.sql" >/dev/null
    fi
}

# start_web WEBROOT HTTPPORT FCGIPORT RUNDIR
start_web() {
    local web=$1 http=$2 fcgi=$3 run=$4
    mkdir -p "$run/tmp"
    MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$web" /socket=tcp:127.0.0.1:$fcgi >"$run/fastcgi.log" 2>&1 &
    echo $! >"$run/fastcgi.pid"
    cat >"$run/nginx.conf" <<EOF
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events { worker_connections 64; }
http {
    access_log off;
    client_max_body_size 20m;
    client_body_temp_path $run/tmp; fastcgi_temp_path $run/tmp; proxy_temp_path $run/tmp;
    uwsgi_temp_path $run/tmp; scgi_temp_path $run/tmp;
    server {
        listen 127.0.0.1:$http;
        root $web;
        location / {
            index Default.aspx;
            fastcgi_index Default.aspx;
            fastcgi_pass 127.0.0.1:$fcgi;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
        }
    }
}
EOF
    /usr/sbin/nginx -c "$run/nginx.conf" -p "$run"
    for _ in $(seq 1 120); do
        curl -sf -o /dev/null "http://127.0.0.1:$http/Default.aspx" && return 0
        sleep 1
    done
    echo "the web server did not answer; see $run/fastcgi.log" >&2
    return 1
}

stop_web() {
    [ -f "$1/nginx.pid" ] && kill "$(cat "$1/nginx.pid")" 2>/dev/null
    [ -f "$1/fastcgi.pid" ] && kill "$(cat "$1/fastcgi.pid")" 2>/dev/null
    true
}
