#!/usr/bin/env bash
# Starts the site on 127.0.0.1:8080 with the SQL Server stand-in and an SMTP server beside it.
# With a command (./run.sh dotnet test tests), runs it against the site; either way stops all that it started.
set -e
cd "$(dirname "$0")"
run=$PWD/.run
rm -rf "$run" && mkdir -p "$run"
export MONO_IOMAP=all MAIL_DIR=$run/mail SITE=http://127.0.0.1:8080/jobs.ashx
dotnet build src/App.vbproj -nologo -v q
dotnet build stubs/SqlServer -nologo -v q
trap 'kill $(jobs -p) 2>/dev/null; wait' EXIT
dotnet stubs/SqlServer/bin/SqlServer.dll 14330 &
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$MAIL_DIR" &
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1 &
cat > "$run/nginx.conf" <<CONF
daemon off; pid $run/nginx.pid; error_log $run/nginx.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:8080; root $PWD/src;
    location / { include /etc/nginx/fastcgi.conf; fastcgi_param PATH_INFO ""; fastcgi_pass 127.0.0.1:9000; }
  }
}
CONF
nginx -c "$run/nginx.conf" &
for i in $(seq 60); do curl -sf -o /dev/null "$SITE" && break; sleep 1; done
echo "site: $SITE"
if [ $# -gt 0 ]; then "$@"; else wait; fi
