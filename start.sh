#!/usr/bin/env bash
# Builds the site and starts it on http://127.0.0.1:8080/: PostgreSQL (fresh, 127.0.0.1:5433), the
# SQL Server stand-in (127.0.0.1:1433, loads db/schema.sql and db/seed.sql), fastcgi-mono-server4 and
# nginx. Run it to use the site (Ctrl-C stops everything); test.sh sources it for start_stack/stop_stack.
set -euo pipefail
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
RUN=${RUN:-/tmp/budget-run}
PGBIN=/usr/lib/postgresql/15/bin
export MONO_IOMAP=all

build_all() {
  dotnet build "$ROOT/src/UIBudgetWeb.vbproj" -nologo -v q
  dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -nologo -v q
}

wait_for() { # wait_for <seconds> <command...>
  local n=$1; shift
  for ((i = 0; i < n * 4; i++)); do "$@" >/dev/null 2>&1 && return 0; sleep 0.25; done
  echo "timed out waiting for: $*" >&2; return 1
}

start_stack() {
  stop_stack
  rm -rf "$RUN" && mkdir -p "$RUN/pg" "$RUN/nginx"
  chown postgres "$RUN/pg"
  runuser -u postgres -- "$PGBIN/initdb" -D "$RUN/pg" -A trust -E UTF8 --locale=C.UTF-8 >"$RUN/initdb.log"
  runuser -u postgres -- "$PGBIN/pg_ctl" -D "$RUN/pg" -l "$RUN/pg/pg.log" -w \
    -o "-p 5433 -k $RUN/pg -c listen_addresses=127.0.0.1" start >/dev/null
  dotnet "$ROOT/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" "$ROOT/db/schema.sql" "$ROOT/db/seed.sql" >"$RUN/sqlserver.log" 2>&1 &
  echo $! >"$RUN/sqlserver.pid"
  wait_for 60 grep -q "ready" "$RUN/sqlserver.log" || { cat "$RUN/sqlserver.log"; return 1; }
  mkdir -p "$RUN/tmp"
  TMPDIR=$RUN/tmp fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:9000 >"$RUN/fastcgi.log" 2>&1 &
  echo $! >"$RUN/fastcgi.pid"
  cat >"$RUN/nginx/nginx.conf" <<CONF
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/nginx;
  fastcgi_temp_path $RUN/nginx;
  server {
    listen 127.0.0.1:8080;
    charset utf-8;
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
  nginx -c "$RUN/nginx/nginx.conf"
  wait_for 120 curl -sf -o /dev/null http://127.0.0.1:8080/Login.aspx || { cat "$RUN/fastcgi.log"; return 1; }
}

stop_stack() {
  [ -f "$RUN/nginx/nginx.pid" ] && nginx -c "$RUN/nginx/nginx.conf" -s stop 2>/dev/null || true
  for p in fastcgi sqlserver; do
    [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true
  done
  [ -d "$RUN/pg" ] && runuser -u postgres -- "$PGBIN/pg_ctl" -D "$RUN/pg" -m fast stop >/dev/null 2>&1 || true
}

if [ "${BASH_SOURCE[0]}" = "$0" ]; then
  build_all
  trap stop_stack EXIT
  start_stack
  echo "http://127.0.0.1:8080/Login.aspx"
  wait
fi
