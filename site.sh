#!/usr/bin/env bash
# Builds the page and serves it under Apache with mod_mono on 127.0.0.1:$PORT (default 8080).
#   ./site.sh start   build, copy the site to $SITE_DIR/www, create its database when missing, start Apache
#   ./site.sh stop    stop Apache
#   ./site.sh test    start a site of its own on port 8081 with a new database, run the tests in tests/, stop
set -euo pipefail
cd "$(dirname "$0")"
# The tests get a site of their own, with a new database, beside a site that may be running.
[ "${1:-}" = test ] && PORT=${PORT:-8081} && SITE_DIR=${SITE_DIR:-/var/tmp/assessment-site-test}
PORT=${PORT:-8080}
SITE_DIR=${SITE_DIR:-/var/tmp/assessment-site}
WWW=$SITE_DIR/www
CONF=$SITE_DIR/apache/httpd.conf

start() {
    dotnet build src/App.vbproj -nologo -v q
    mkdir -p "$WWW/App_Data" "$SITE_DIR/apache"
    rm -rf "$WWW/bin" "$WWW/html" "$WWW/Assessment"
    cp -r src/bin src/html src/Assessment src/Web.config "$WWW/"
    [ -f "$WWW/App_Data/CAS.db" ] || sqlite3 "$WWW/App_Data/CAS.db" < src/App_Data/schema.sql
    chown -R www-data:www-data "$WWW"
    cat > "$CONF" <<CONF
ServerRoot $SITE_DIR/apache
PidFile $SITE_DIR/apache/httpd.pid
Listen 127.0.0.1:$PORT
ServerName localhost
LoadModule mpm_prefork_module /usr/lib/apache2/modules/mod_mpm_prefork.so
LoadModule authz_core_module /usr/lib/apache2/modules/mod_authz_core.so
LoadModule mime_module /usr/lib/apache2/modules/mod_mime.so
LoadModule alias_module /usr/lib/apache2/modules/mod_alias.so
LoadModule mono_module /usr/lib/apache2/modules/mod_mono.so
TypesConfig /etc/mime.types
ErrorLog $SITE_DIR/apache/error.log
User www-data
Group www-data
DocumentRoot $WWW
MonoServerPath site$PORT /usr/bin/mod-mono-server4
MonoApplications site$PORT "/:$WWW"
MonoSetEnv site$PORT MONO_IOMAP=all
<Location />
  MonoSetServerAlias site$PORT
  SetHandler mono
</Location>
Alias /javascript /usr/share/javascript
<Location /javascript>
  SetHandler None
</Location>
<Directory /usr/share/javascript>
  Require all granted
</Directory>
CONF
    stop
    apache2 -f "$CONF" -k start
    for _ in $(seq 120); do
        curl -sf -o /dev/null "http://127.0.0.1:$PORT/SignIn.axd" && return 0
        sleep 1
    done
    echo "the site did not answer on port $PORT" >&2
    return 1
}

stop() {
    [ -f "$SITE_DIR/apache/httpd.pid" ] && apache2 -f "$CONF" -k stop || true
    while [ -f "$SITE_DIR/apache/httpd.pid" ] && kill -0 "$(cat "$SITE_DIR/apache/httpd.pid")" 2>/dev/null; do sleep 1; done
    # mod_mono leaves its Mono server running; it would serve the next start.
    pkill -f "mod_mono_server_site$PORT( |$)" || true
}

case "${1:-}" in
    start) start ;;
    stop) stop ;;
    test)
        rm -f "$WWW/App_Data/CAS.db"
        start
        trap stop EXIT
        SITE_URL="http://127.0.0.1:$PORT" SITE_DB="$WWW/App_Data/CAS.db" dotnet test tests/Tests.vbproj -nologo
        ;;
    *) echo "usage: $0 start|stop|test" >&2; exit 2 ;;
esac
