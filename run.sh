#!/usr/bin/env bash
# bash run.sh start: installs what is missing, starts MariaDB, loads the schema, builds the page and
#                    serves it on 127.0.0.1:8080 (nginx in front of fastcgi-mono-server4).
# bash run.sh test:  the same, then builds and runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
work=/tmp/tpsms-web # the web server's working directory, and its logs
page="http://127.0.0.1:8080/frmScheduleDtl.aspx?Type=0&PlandSendDate=&ScheduleId="

if ! dpkg -s mono-devel mono-fastcgi-server4 nginx-light mariadb-server >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-devel mono-fastcgi-server4 nginx-light mariadb-server >/dev/null
fi

if ! mysqladmin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  mysqld_safe --bind-address=127.0.0.1 >/dev/null 2>&1 &
  for i in $(seq 60); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql < src/tpsms.sql

dotnet build src/App.vbproj -nologo -v q

mkdir -p $work
for pid in $work/*.pid; do [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null || true; rm -f "$pid"; done
sleep 1
cat > $work/nginx.conf <<CONF
pid $work/nginx.pid;
error_log $work/nginx.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:8080;
    root $root/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9131;
    }
  }
}
CONF
(cd $work && exec fastcgi-mono-server4 --applications=/:$root/src --socket=tcp:127.0.0.1:9131 >fastcgi.log 2>&1) &
echo $! > $work/fastcgi.pid
nginx -c $work/nginx.conf
for i in $(seq 120); do curl -sf -o /dev/null "$page" && break; sleep 1; done
echo "The page: $page"

if [ "${1:-}" = test ]; then
  dotnet build tests/Tests.vbproj -nologo -v q
  mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll -parallel none
fi
