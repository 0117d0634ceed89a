#!/usr/bin/env bash
# Installs what this machine lacks, builds, starts PostgreSQL with a fresh database "cas" (schema
# and sample data) and serves the site at http://127.0.0.1:8080/ through nginx and
# fastcgi-mono-server4.
#   bash run.sh start   serves until stopped (Ctrl-C)
#   bash run.sh test    serves in the background and runs the tests
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$(pwd)
export MONO_IOMAP=all
need=""
for p in mono-runtime mono-devel mono-fastcgi-server4 libmono-system-web4.0-cil nginx postgresql curl; do
  dpkg -s $p >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
[ -d node_modules/jquery ] || npm ci --no-audit --no-fund
dotnet build src/App.vbproj -nologo -v q
dotnet build stubs/Stubs.vbproj -nologo -v q

ver=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$ver *main" || pg_createcluster $ver main
pg_ctlcluster $ver main start 2>/dev/null || true
pg() { runuser -u postgres -- psql -v ON_ERROR_STOP=1 -q "$@"; }
pg -c "DROP DATABASE IF EXISTS cas WITH (FORCE)" -c "DROP ROLE IF EXISTS cas" \
   -c "CREATE ROLE cas LOGIN PASSWORD 'cas'" -c "CREATE DATABASE cas OWNER cas"
PGPASSWORD=cas psql -h 127.0.0.1 -U cas -d cas -v ON_ERROR_STOP=1 -q -f db/schema.sql -f db/sample.sql

pkill -f fastcgi-mono-server4 || true
[ -f /tmp/cas-nginx.pid ] && kill "$(cat /tmp/cas-nginx.pid)" 2>/dev/null && sleep 1
cat > /tmp/cas-nginx.conf <<CONF
pid /tmp/cas-nginx.pid;
error_log /tmp/cas-nginx-error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:8080;
    root $ROOT;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
nginx -c /tmp/cas-nginx.conf
mkdir -p logs
serve() { fastcgi-mono-server4 /applications=/:"$ROOT" /socket=tcp:127.0.0.1:9000; }
if [ "${1:-start}" = test ]; then
  serve > logs/fastcgi.log 2>&1 &
  for i in $(seq 90); do curl -sf -o /dev/null http://127.0.0.1:8080/stubs/SignIn.aspx && break; sleep 1; done
  set +e
  dotnet test tests/Tests.vbproj -nologo | tee logs/test.log
  rc=${PIPESTATUS[0]}
  sed -nE 's/.*Failed: +([0-9]+), Passed: +([0-9]+).*/\2 passed, \1 failed/p' logs/test.log
  pkill -f fastcgi-mono-server4
  nginx -c /tmp/cas-nginx.conf -s stop
  exit $rc
else
  echo "Serving http://127.0.0.1:8080/src/NewAppointment.aspx?Ecode=CT01&Date=$(date +%d/%m/%Y)&Time=09:30-20&AE=A"
  serve
fi
