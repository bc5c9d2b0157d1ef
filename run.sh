#!/usr/bin/env bash
# ./run.sh start: builds the Dialysis Schedule site and serves it on 127.0.0.1:8080 until Ctrl-C.
# ./run.sh test: the same against a new test database on 127.0.0.1:8081, runs the tests, then stops it all.
set -euo pipefail
cd "$(dirname "$0")"
mode=${1:-start}
case $mode in
    start) db=dialysis port=8080 fcgi=9000 ;;
    test) db=dialysis_test port=8081 fcgi=9001 ;;
    *) echo "usage: $0 start|test" >&2; exit 2 ;;
esac
site=$PWD/.site/$mode

# Build
dotnet build src/App.vbproj -nologo -v q -o "$site/bin"
dotnet build stubs/Stubs.vbproj -nologo -v q -o "$site/bin"

# Database: the role and the database when missing (the test database anew), then schema and sample data
read -r version cluster _ < <(pg_lsclusters -h)
pg_ctlcluster "$version" "$cluster" start &>/dev/null || true
sql() { runuser -u postgres -- psql -qAtX -v ON_ERROR_STOP=1 -c "$1"; }
[ "$(sql "SELECT 1 FROM pg_roles WHERE rolname = 'dialysis'")" = 1 ] || sql "CREATE ROLE dialysis LOGIN PASSWORD 'dialysis'"
[ "$mode" = start ] || sql "DROP DATABASE IF EXISTS $db"
[ "$(sql "SELECT 1 FROM pg_database WHERE datname = '$db'")" = 1 ] || sql "CREATE DATABASE $db OWNER dialysis"
PGPASSWORD=dialysis psql -qX -v ON_ERROR_STOP=1 -h 127.0.0.1 -U dialysis -d "$db" -f db/schema.sql -f stubs/sample-data.sql

# Site folder
npm ci --no-audit --no-fund --silent
mkdir -p "$site/App_Data"
cp src/DialysisSchedule.aspx stubs/SignIn.aspx node_modules/jquery/dist/jquery.min.js node_modules/jquery-ui/dist/jquery-ui.min.js "$site/"
sed "s/Database=dialysis;/Database=$db;/" src/Web.config > "$site/Web.config"

# Host: fastcgi-mono-server4 behind nginx, with its own config, pid and logs in a temp folder
tmp=$(mktemp -d)
cat > "$tmp/nginx.conf" <<EOF
user root;
pid $tmp/nginx.pid;
error_log $tmp/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $tmp/body;
    fastcgi_temp_path $tmp/fastcgi;
    server {
        listen 127.0.0.1:$port;
        location / {
            root $site;
            fastcgi_pass 127.0.0.1:$fcgi;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
EOF
fastcgi-mono-server4 /applications=/:"$site"/ /socket=tcp:127.0.0.1:$fcgi > "$tmp/fastcgi.log" 2>&1 &
fcgi_pid=$!
nginx -c "$tmp/nginx.conf"
trap 'kill $fcgi_pid "$(cat "$tmp/nginx.pid")" 2>/dev/null || true' EXIT
for _ in $(seq 60); do
    curl -sf -o /dev/null "http://127.0.0.1:$port/jquery.min.js" && break
    sleep 1
done

if [ "$mode" = start ]; then
    echo "Dialysis Schedule is served at http://127.0.0.1:$port/ (Ctrl-C stops it). A sample patient:"
    echo "http://127.0.0.1:$port/SignIn.aspx?UserCode=U1&Hocode=H1&DoCode=D1&PatientNo=P1001&OPNKey=&DialReqNo=1"
    wait $fcgi_pid
else
    dotnet test tests/Tests.vbproj -nologo
fi
