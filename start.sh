#!/usr/bin/env bash
# Starts the web site on http://127.0.0.1:$PORT/ (default 8080): the SQL Server stand-in of
# stubs/SqlServer with the ZENDATO database, fastcgi-mono-server4 for src/ZENDATO.Test and nginx
# in front of it. Stays in the foreground; Ctrl-C stops all three.
# Settings: PORT, FCGI_PORT (9000), SQL_PORT (1433), SQL_INSTANCE (ZENDATO), RUN_DIR (.run: data and logs).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
site=$here/src/ZENDATO.Test
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
SQL_PORT=${SQL_PORT:-1433}
SQL_INSTANCE=${SQL_INSTANCE:-ZENDATO}
RUN_DIR=${RUN_DIR:-$here/.run}
mkdir -p "$RUN_DIR"
RUN_DIR=$(cd "$RUN_DIR" && pwd)
[ -n "${NO_BUILD:-}" ] || dotnet build "$here/ZENVORIA.sln" -nologo -v q -clp:ErrorsOnly
export MONO_IOMAP=all
pids=()
stop() { kill "${pids[@]}" 2>/dev/null || true; wait 2>/dev/null || true; }
trap stop EXIT
trap 'exit 0' INT TERM
dotnet "$here/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" --port "$SQL_PORT" --data "$RUN_DIR/data" \
	--user sa --password zendato --instance "$SQL_INSTANCE" --init "ZENDATO=$site/App_Data/ZENDATO.sql" &
pids+=($!)
fastcgi-mono-server4 /applications=/:"$site"/ /socket=tcp:127.0.0.1:"$FCGI_PORT" > "$RUN_DIR/fastcgi.log" 2>&1 &
pids+=($!)
sed -e "s|@RUN@|$RUN_DIR|g" -e "s|@SITE@|$site|g" -e "s|@PORT@|$PORT|g" -e "s|@FCGI_PORT@|$FCGI_PORT|g" \
	"$here/nginx.conf.template" > "$RUN_DIR/nginx.conf"
nginx -c "$RUN_DIR/nginx.conf" &
pids+=($!)
echo "Site: http://127.0.0.1:$PORT/List_Guitar.aspx"
wait -n
