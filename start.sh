#!/usr/bin/env bash
# Builds the site and starts it on this machine: MariaDB (schema tpsms), the CUPS printer queue "PDF"
# (the printer's stand-in), fastcgi-mono-server4 and nginx on 127.0.0.1. Services run in the
# background with their logs in .run/; run it again to restart the web host.
set -euo pipefail
cd "$(dirname "$0")"
top=$PWD run=$PWD/.run
mkdir -p "$run/tmp"
dotnet build src/App.vbproj -nologo -v q

# MariaDB on port 3316, data in .run/db.
if ! mariadb-admin --socket="$run/mysql.sock" ping >/dev/null 2>&1; then
  [ -d "$run/db/mysql" ] || mariadb-install-db --user=root --datadir="$run/db" --auth-root-authentication-method=normal --skip-test-db >"$run/db-install.log" 2>&1
  setsid mariadbd --user=root --datadir="$run/db" --bind-address=127.0.0.1 --port=3316 --socket="$run/mysql.sock" >"$run/db.log" 2>&1 < /dev/null &
  for _ in $(seq 60); do mariadb-admin --socket="$run/mysql.sock" ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb --socket="$run/mysql.sock" < db/tpsms.sql

# The server's printer: a CUPS queue that prints to PDF files in $HOME/PDF.
pgrep -x cupsd >/dev/null || { setsid /usr/sbin/cupsd -f >/dev/null 2>&1 < /dev/null & }
for _ in $(seq 30); do lpstat -r 2>/dev/null | grep -qx "scheduler is running" && break; sleep 1; done
lpadmin -p PDF -E -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd -o PageSize=Letter -o Duplex-default=None
lpadmin -d PDF

# The web host, from .run/ so that the pages' "C:\WINDOWS\Temp\..." files land there.
for name in fastcgi nginx; do [ -f "$run/$name.pid" ] && kill "$(cat "$run/$name.pid")" 2>/dev/null || true; done
sleep 1
(cd "$run" && { setsid fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9091 >fastcgi.log 2>&1 < /dev/null & echo $! >fastcgi.pid; })
cat >"$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/tmp; fastcgi_temp_path $run/tmp; proxy_temp_path $run/tmp;
  uwsgi_temp_path $run/tmp; scgi_temp_path $run/tmp;
  server {
    listen 127.0.0.1:8080;
    location / {
      root $top/src;
      fastcgi_pass 127.0.0.1:9091;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
setsid nginx -e "$run/nginx.log" -c "$run/nginx.conf" >/dev/null 2>&1 < /dev/null &
url="http://127.0.0.1:8080/frmCreditLogRpt.aspx?dateFrm=2026-12-01&dateTo=2026-12-31"
for _ in $(seq 120); do curl -fs -o /dev/null "$url" && break; sleep 1; done
echo "$url"
