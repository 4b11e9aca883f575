#!/usr/bin/env bash
# Ends what scripts/start.sh started: nginx, fastcgi-mono-server4 and, when it started it, PostgreSQL.
top=$(cd "$(dirname "$0")/.." && pwd)
run="$top/run"
for f in nginx.pid.start fastcgi.pid; do
    [ -f "$run/$f" ] && kill "$(cat "$run/$f")" 2>/dev/null
    rm -f "$run/$f"
done
if [ -f "$run/started-postgres" ]; then
    pg_ctlcluster "$(ls /etc/postgresql | sort -n | tail -1)" main stop
    rm -f "$run/started-postgres"
fi
exit 0
