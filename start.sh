#!/usr/bin/env bash
# Builds the site and serves it on http://127.0.0.1:8080/add.aspx with the stand-ins of stubs/, until Ctrl+C.
# Given a command (bash start.sh dotnet test tests), it runs that command while the site is up, then stops.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
run=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$run"' EXIT

dotnet build src/App.vbproj
dotnet build stubs/ActiveDirectory/ActiveDirectory.vbproj -o "$run/ad"
[ -f src/App_Data/app.db ] || sqlite3 src/App_Data/app.db < src/App_Data/schema.sql
export SITE_DATABASE=$root/src/App_Data/app.db

mono "$run/ad/ActiveDirectory.exe" stubs/ActiveDirectory/accounts.txt &
# The server runs from a copy whose config keeps an unhandled exception in a background thread from ending
# the site: Mono's LDAP client (the check button) can throw one in its reader thread as its connection closes.
cp /usr/lib/mono/4.5/fastcgi-mono-server4.exe "$run/"
cat > "$run/fastcgi-mono-server4.exe.config" <<CONF
<configuration>
  <dllmap dll="fpm_helper" target="libfpm_helper.so"/>
  <runtime><legacyUnhandledExceptionPolicy enabled="1"/></runtime>
</configuration>
CONF
PATH="$root/stubs:$PATH" MONO_IOMAP=all mono "$run/fastcgi-mono-server4.exe" /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 &
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:8080;
    root $root/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
nginx -c "$run/nginx.conf" &
for i in $(seq 120); do curl -sf -o /dev/null http://127.0.0.1:8080/logon.aspx && break; sleep 1; done
echo "Serving http://127.0.0.1:8080/add.aspx (Ctrl+C stops)"
if [ $# -gt 0 ]; then "$@"; else wait; fi
