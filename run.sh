#!/bin/bash
# ./run.sh start | stop | test: builds and starts the site on 127.0.0.1:$PORT (8080 by default),
# ends what start began, or runs the tests against a site started on a fresh database.
set -e
cd "$(dirname "$0")"
ROOT=$PWD RUN=$PWD/.run PORT=${PORT:-8080} FCGI=${FCGI:-9000}
export MONO_IOMAP=all
mkdir -p "$RUN/tmp"

start() {
    dotnet build src -nologo -v q
    dotnet build stubs/SqlServer -nologo -v q -o "$RUN/sql"
    dotnet "$RUN/sql/SqlServer.dll" 14330 "${DB:-src/App_Data/Feedback.db}" src/App_Data/Feedback.sql > "$RUN/sql.log" 2>&1 &
    echo $! > "$RUN/sql.pid"
    PATH=$ROOT/stubs:$PATH fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI > "$RUN/fcgi.log" 2>&1 &
    echo $! > "$RUN/fcgi.pid"
    sed "s|PORT|$PORT|;s|SRC|$ROOT/src|;s|FCGI|$FCGI|" stubs/nginx.conf > "$RUN/nginx.conf"
    nginx -p "$RUN" -c "$RUN/nginx.conf" -e "$RUN/nginx.err"
    for i in $(seq 120); do
        curl -sf -o /dev/null "http://127.0.0.1:$PORT/Home/About" && { echo "site: http://127.0.0.1:$PORT/"; return; }
        sleep 1
    done
    echo "the site did not start; see $RUN" >&2; return 1
}

stop() {
    for p in nginx fcgi sql; do
        [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null; rm -f "$RUN/$p.pid"
    done
    return 0
}

case "$1" in
    start) start ;;
    stop) stop ;;
    test)
        rm -f "$RUN/test.db"
        DB=$RUN/test.db start || { stop; exit 1; }
        dotnet test tests -nologo && r=0 || r=$?
        stop; exit $r ;;
    *) echo "usage: ./run.sh start|stop|test" >&2; exit 2 ;;
esac
