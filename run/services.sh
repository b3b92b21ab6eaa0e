#!/usr/bin/env bash
# Starts or stops, on loopback, everything both applications need, building first what is not built yet: PostgreSQL,
# the SQL Server stand-in (stubs/SqlServer) with the data file BQDATA (made the first time), the mail sink (Debian's
# python3-aiosmtpd, mails into run/mail/), one Mono fastcgi server holding /WebSuite and /BQOWSWebService, and nginx
# on 127.0.0.1:$BQ_HTTP_PORT.
# Settings (environment): BQ_HTTP_PORT (8080), BQ_FCGI_PORT (9000), BQ_SQL_PORT (1433), BQ_SMTP_PORT (2525), BQ_PG_CLUSTER (main), BQ_PG.
set -u
top=$(cd "$(dirname "$0")/.." && pwd)
tmp=$top/run/tmp
export BQ_HTTP_PORT=${BQ_HTTP_PORT:-8080} BQ_SQL_PORT=${BQ_SQL_PORT:-1433} BQ_SMTP_PORT=${BQ_SMTP_PORT:-2525}
export BQ_FCGI_PORT=${BQ_FCGI_PORT:-9000}
export BQ_PG_CLUSTER=${BQ_PG_CLUSTER:-main}
pgport=$(pg_lsclusters -h 2>/dev/null | awk -v c="$BQ_PG_CLUSTER" '$2==c {print $3}')
export BQ_PG=${BQ_PG:-"Host=127.0.0.1;Port=${pgport:-5432};Username=postgres;Password=postgres"}
export MONO_IOMAP=all

stop() {
  for p in nginx fastcgi sqlserver smtp; do
    [ -f "$tmp/$p.pid" ] && kill "$(cat "$tmp/$p.pid")" 2>/dev/null
    rm -f "$tmp/$p.pid"
  done
  sleep 1
}

wait_port() { for _ in $(seq 1 "${2:-60}"); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 1; done; echo "port $1 did not open" >&2; return 1; }

start() {
  stop
  mkdir -p "$tmp" "$top/run/mail/tmp" "$top/run/mail/new" "$top/run/mail/cur"
  # A clean checkout: build what is not built yet.
  for p in stubs/SqlServer/SqlServer 001_BQOWSWebService/src/BQOWSWebService 002_WebSuite/src/WebSuite; do
    [ -f "$top/$(dirname "$p")/bin/$(basename "$p").dll" ] && continue
    dotnet build -nologo -v q "$top/$p.vbproj" >"$tmp/build.log" 2>&1 || { cat "$tmp/build.log"; echo "build of $p failed" >&2; return 1; }
  done
  pg_ctlcluster 15 "$BQ_PG_CLUSTER" start 2>/dev/null
  su postgres -c "psql -q -p ${pgport:-5432} -c \"ALTER USER postgres PASSWORD 'postgres'\"" >/dev/null
  if [ -f "$top/stubs/SqlServer/bin/SqlServer.dll" ]; then
    nohup dotnet "$top/stubs/SqlServer/bin/SqlServer.dll" >"$tmp/sqlserver.log" 2>&1 &
    echo $! >"$tmp/sqlserver.pid"
    wait_port "$BQ_SQL_PORT"
    # The programs' data file BQDATA, made from sql/schema.sql the first time.
    su postgres -c "psql -Atq -p ${pgport:-5432} -c \"SELECT 1 FROM pg_database WHERE datname = 'bqdata'\"" | grep -q 1 \
      || "$top/run/newdatafile.sh" BQDATA
  fi
  nohup /usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$BQ_SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$top/run/mail" >"$tmp/smtp.log" 2>&1 &
  echo $! >"$tmp/smtp.pid"
  nohup fastcgi-mono-server4 "/applications=/WebSuite:$top/002_WebSuite/src,/BQOWSWebService:$top/001_BQOWSWebService/src" \
    "/socket=tcp:127.0.0.1:$BQ_FCGI_PORT" /printlog=false >"$tmp/fastcgi.log" 2>&1 &
  echo $! >"$tmp/fastcgi.pid"
  wait_port "$BQ_FCGI_PORT"
  cat >"$tmp/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $tmp/nginx.pid;
error_log $tmp/nginx-error.log;
daemon off;
events { worker_connections 64; }
http {
  access_log $tmp/nginx-access.log;
  client_body_temp_path $tmp/body; fastcgi_temp_path $tmp/fastcgi; proxy_temp_path $tmp/proxy;
  uwsgi_temp_path $tmp/uwsgi; scgi_temp_path $tmp/scgi;
  client_max_body_size 20m;
  server {
    listen 127.0.0.1:$BQ_HTTP_PORT;
    root $top;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$BQ_FCGI_PORT;
      fastcgi_read_timeout 300;
    }
  }
}
CONF
  nohup nginx -c "$tmp/nginx.conf" >"$tmp/nginx.log" 2>&1 &
  echo $! >"$tmp/nginx.pid"
  wait_port "$BQ_HTTP_PORT"
}

case "${1:-start}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
