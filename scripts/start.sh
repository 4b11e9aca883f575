#!/usr/bin/env bash
# Installs what is missing, builds the site, sets up its PostgreSQL database and starts it at
# http://127.0.0.1:8080/ (fastcgi-mono-server4 behind nginx). scripts/stop.sh ends what it started.
# With --fresh the database is made anew, empty but for the hospital's own rows.
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
run="$top/run"
mkdir -p "$run"
export MONO_IOMAP=all

need=""
for pair in mono:mono-complete fastcgi-mono-server4:mono-fastcgi-server4 nginx:nginx-light \
            pg_ctlcluster:postgresql x86_64-w64-mingw32-windres:binutils-mingw-w64-x86-64; do
    command -v "${pair%%:*}" >/dev/null || need="$need ${pair#*:}"
done
[ -f /usr/share/javascript/jquery/jquery.js ] || need="$need libjs-jquery"
if [ -n "$need" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi

dotnet build "$top/src/App.vbproj" -nologo -v quiet

version=$(ls /etc/postgresql | sort -n | tail -1)
if ! pg_lsclusters -h | grep -q "^$version main .* online"; then
    pg_ctlcluster "$version" main start
    touch "$run/started-postgres"
fi
psql_admin() { runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 "$@"; }
if [ "${1:-}" = "--fresh" ]; then
    psql_admin -c "drop database if exists theatre"
fi
psql_admin -tc "select 1 from pg_roles where rolname = 'theatre'" | grep -q 1 ||
    psql_admin -c "create role theatre login password 'theatre'"
if ! psql_admin -tc "select 1 from pg_database where datname = 'theatre'" | grep -q 1; then
    psql_admin -c "create database theatre owner theatre"
    PGPASSWORD=theatre psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U theatre -d theatre -f "$top/src/App_Data/schema.sql"
fi

fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
sed -e "s|@RUN@|$run|g" -e "s|@SRC@|$top/src|g" "$top/scripts/nginx.conf" > "$run/nginx.conf"
nginx -p "$run" -c "$run/nginx.conf" -g "daemon off;" > "$run/nginx.log" 2>&1 &
echo $! > "$run/nginx.pid.start"

for i in $(seq 1 60); do
    code=$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/Login.aspx || true)
    [ "$code" = "200" ] && { echo "site started at http://127.0.0.1:8080/"; exit 0; }
    sleep 1
done
echo "the site did not start; see $run/fastcgi.log" >&2
exit 1
