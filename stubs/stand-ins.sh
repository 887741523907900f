#!/usr/bin/env bash
# Installs and starts on this machine what OnlineOrderImport needs and cannot have here: PostgreSQL behind
# the SQL Server stand-in (stubs/SqlServerStandIn) with the login orderimport / orderimport and the database
# onlineorders (src/Database/Schema.sql), the sync-service stand-in (stubs/SyncServiceStandIn) on
# 127.0.0.1:443 with its order file stubs/log/orders.json, its certificate (made here and put into Mono's
# trust store, since the program checks the service's certificate) and its proxy on 127.0.0.1:8080, the
# FTP server (Debian's pyftpdlib) on 127.0.0.1:21 with its root in stubs/log/ftp, and Xvfb with a window
# manager (openbox, which minimizes as the program expects) and a system tray (Debian's trayer) for the
# program's tray icon where there is no display.
#   bash stubs/stand-ins.sh        start them
#   bash stubs/stand-ins.sh run    start them, then build the program and start it
#   bash stubs/stand-ins.sh test   start them, then build and run the tests
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
top=$(dirname "$here")
logs=$here/log
mkdir -p "$logs"

missing=""
for p in mono-complete xvfb openbox trayer postgresql python3-pyftpdlib openssl; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >"$logs/apt.log"
fi

wait_port() { for _ in $(seq 60); do (echo >"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 1; done; echo "nothing listens on port $1" >&2; return 1; }

# PostgreSQL: the login and, when it is missing, the database with its schema
# (a machine stopped without shutting PostgreSQL down keeps its socket's lock file, whose pid may by then be
# another process's or a killed server's not yet reaped, and PostgreSQL then will not start: when that pid is
# no running postgres, the test pg_ctlcluster makes of its pid file, the lock file goes)
lock=/var/run/postgresql/.s.PGSQL.5432.lock
if [ -f "$lock" ] && ! grep -qaw postgres "/proc/$(head -n 1 "$lock")/cmdline" 2>/dev/null; then rm -f "$lock"; fi
pg_ctlcluster "$(ls /etc/postgresql | sort -n | tail -1)" main start 2>/dev/null || true
wait_port 5432
pgsql() { su postgres -c "psql -qtAc \"$1\""; }
[ "$(pgsql "select 1 from pg_roles where rolname = 'orderimport'")" = 1 ] || pgsql "create role orderimport login password 'orderimport'"
if [ "$(pgsql "select 1 from pg_database where datname = 'onlineorders'")" != 1 ]; then
  su postgres -c "createdb -O orderimport onlineorders"
  PGPASSWORD=orderimport psql -q -h 127.0.0.1 -U orderimport -d onlineorders -v ON_ERROR_STOP=1 -f "$top/src/Database/Schema.sql"
fi

# The SQL Server stand-in on 127.0.0.1:1433
pkill -f SqlServerStandIn.dll 2>/dev/null || true
dotnet build -nologo -v q -c Release "$here/SqlServerStandIn" -o "$here/SqlServerStandIn/bin/out" >"$logs/build-sql.log"
nohup dotnet "$here/SqlServerStandIn/bin/out/SqlServerStandIn.dll" >"$logs/sql-server.log" 2>&1 &
wait_port 1433

# The sync-service stand-in on 127.0.0.1:443 and the proxy on 8080 that stands in for the internet
pkill -f SyncServiceStandIn.dll 2>/dev/null || true
[ -f "$logs/orders.json" ] || echo '{"V1OnlineSyncService": {}, "ESMSyncService": {}}' >"$logs/orders.json"
# (Mono's trust store files a certificate under a hash of its subject, and cert-sync, replacing an earlier
# one of the same subject, drops the new one with it: each certificate gets a subject of its own)
[ -f "$logs/sync-service.key" ] || openssl req -x509 -newkey rsa:2048 -nodes -days 3650 \
  -subj "/CN=127.0.0.1/O=Sync-service stand-in $(date +%s)" -addext subjectAltName=IP:127.0.0.1 \
  -keyout "$logs/sync-service.key" -out "$logs/sync-service.crt" 2>/dev/null
cert-sync --quiet --user "$logs/sync-service.crt"
dotnet build -nologo -v q -c Release "$here/SyncServiceStandIn" -o "$here/SyncServiceStandIn/bin/out" >"$logs/build-sync.log"
nohup dotnet "$here/SyncServiceStandIn/bin/out/SyncServiceStandIn.dll" "$logs/orders.json" 8080 \
  "$logs/sync-service.crt" "$logs/sync-service.key" >"$logs/sync-service.log" 2>&1 &
wait_port 443
wait_port 8080
export SYNC_ORDERS_FILE=$logs/orders.json

# The FTP server with the user and password that the program names, its orders folder (SyncFTP.txt) made
pkill -f "pyftpdlib -i 127.0.0.1 -p 21 " 2>/dev/null || true
export FTP_ROOT=$logs/ftp
mkdir -p "$FTP_ROOT/Orders"
nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 21 -u ftpuser -P FTP_PASSWORD -d "$FTP_ROOT" -w >"$logs/ftp.log" 2>&1 &
wait_port 21

# (found by their command lines, which a process killed with a stopped machine and not yet reaped has lost)
if [ -z "${DISPLAY:-}" ]; then
  pgrep -f "Xvfb :99" >/dev/null || { rm -f /tmp/.X99-lock; nohup Xvfb :99 -screen 0 1024x768x24 >"$logs/xvfb.log" 2>&1 & sleep 1; }
  export DISPLAY=:99
  pgrep -fx openbox >/dev/null || { nohup openbox >"$logs/openbox.log" 2>&1 & sleep 1; }
  pgrep -fx trayer >/dev/null || { nohup trayer >"$logs/trayer.log" 2>&1 & sleep 1; }
fi
export MONO_IOMAP=all

case "${1:-}" in
  run)
    dotnet build -nologo -v q -c Release "$top/src" >"$logs/build-program.log"
    cd "$top/src/bin/Release/net48" && http_proxy=http://127.0.0.1:8080 exec mono OnlineOrderImport.exe ;;
  test)
    dotnet build -nologo -v q "$top/tests/OnlineOrderImport.Tests" >"$logs/build-tests.log" || { cat "$logs/build-tests.log"; exit 1; }
    http_proxy=http://127.0.0.1:8080 exec dotnet test --no-build "$top/tests/OnlineOrderImport.Tests" ;;
esac
