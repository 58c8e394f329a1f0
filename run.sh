#!/bin/bash
# ./run.sh test   installs what this machine lacks, builds, starts the program and runs the tests.
# ./run.sh start  builds and starts the program and prints its address.
# The program is the page under nginx on 127.0.0.1:8080, passed on to Mono's ASP.NET FastCGI
# server on 127.0.0.1:9000, with a throwaway PostgreSQL (orafce) cluster on 127.0.0.1:5433.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=${RUN_DIR:-/tmp/pharmacy-run}

install() {
  if ! command -v mono >/dev/null || ! command -v fastcgi-mono-server4 >/dev/null || ! command -v nginx >/dev/null ||
     [ ! -f /usr/share/postgresql/15/extension/orafce.control ]; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-devel mono-fastcgi-server4 nginx-light postgresql-15 postgresql-15-orafce
  fi
}

build() {
  dotnet build "$ROOT/src/App.vbproj" -nologo -v q
  dotnet build "$ROOT/stubs/Stubs.vbproj" -nologo -v q
}

stop() {
  for pidfile in "$RUN/nginx.pid" "$RUN/fastcgi.pid"; do
    [ -f "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true
  done
  [ -d "$RUN/db" ] && runuser -u postgres -- /usr/lib/postgresql/15/bin/pg_ctl -D "$RUN/db" -m fast stop >/dev/null 2>&1 || true
  sleep 1
}

start() {
  stop
  rm -rf "$RUN" && mkdir -p "$RUN" && chown postgres "$RUN"
  local pg=/usr/lib/postgresql/15/bin
  runuser -u postgres -- "$pg/initdb" -D "$RUN/db" -A trust -U postgres >/dev/null
  runuser -u postgres -- "$pg/pg_ctl" -D "$RUN/db" -l "$RUN/postgres.log" -w \
    -o "-c listen_addresses=127.0.0.1 -p 5433 -k $RUN" start >/dev/null
  psql -q -h 127.0.0.1 -p 5433 -U postgres -c "CREATE DATABASE pharmacy"
  psql -q -h 127.0.0.1 -p 5433 -U postgres -d pharmacy -v ON_ERROR_STOP=1 -f "$ROOT/db/schema.sql"

  setsid fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:9000 >"$RUN/fastcgi.log" 2>&1 &
  echo $! >"$RUN/fastcgi.pid"
  cat >"$RUN/nginx.conf" <<CONF
daemon on;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:8080;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi.conf;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
  nginx -c "$RUN/nginx.conf"
  # The first request compiles the markup; wait until the page answers.
  for _ in $(seq 60); do
    curl -sf http://127.0.0.1:8080/PharmacyAjaxRequest.aspx >/dev/null && break
    sleep 2
  done
  echo "The page: http://127.0.0.1:8080/PharmacyAjaxRequest.aspx (sign in: http://127.0.0.1:8080/SignIn.aspx?UserCode=U1&UserName=User)"
}

case "${1:-}" in
  start) build && start ;;
  stop) stop ;;
  test) install && build && start && dotnet test "$ROOT/tests/Tests.vbproj" -nologo ;;
  *) echo "usage: $0 start|stop|test" >&2; exit 2 ;;
esac
