#!/usr/bin/env bash
# Starts draraVel: the SQL Server stand-in, fastcgi-mono-server4 and nginx; the web app is at http://127.0.0.1:8080/draraVel/
#   ./start.sh            build if needed, start, wait; Ctrl-C stops everything
#   ./start.sh --detach   start in the background and return
#   ./start.sh stop       stop what a detached start left running
set -u
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN="$ROOT/.run"
export MONO_IOMAP=all
mkdir -p "$RUN" /tmp/draraVel/mail /tmp/draraVel/log
mkdir -p /tmp/draraVel/import   # ImptPath (tblCtcLookup AppSettings): the import page keeps each login's upload there
mkdir -p /tmp/draraVel/kb && cp "$ROOT/src/Templates/MtgAdd.htm" /tmp/draraVel/kb/   # the MtgAdd nugget's file (09_seed.sql) in KB_FileRootDir

stop() {
  for p in nginx fastcgi commsservice sqlserver; do
    [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null
    rm -f "$RUN/$p.pid"
  done
  sleep 1
}
if [ "${1:-}" = stop ]; then stop; exit 0; fi
stop

SQLPROJ="$ROOT/stubs/SqlServer/SqlServer.vbproj"
SQLDLL="$ROOT/stubs/SqlServer/bin/Release/net10.0/SqlServer.dll"
if [ ! -f "$ROOT/src/bin/draraVel.dll" ] || [ -n "$(find "$ROOT/src" "$ROOT/stubs" \( -name '*.vb' -o -name '*.vbproj' \) -newer "$ROOT/src/bin/draraVel.dll" 2>/dev/null | head -1)" ]; then
  dotnet build "$ROOT/src/draraVel.vbproj" -nologo -v:q || exit 1
fi
if [ -f "$SQLPROJ" ]; then
  [ -f "$SQLDLL" ] && [ -z "$(find "$ROOT/stubs/SqlServer" -name '*.vb' -newer "$SQLDLL" | head -1)" ] || dotnet build "$SQLPROJ" -c Release -nologo -v:q || exit 1
  dotnet "$SQLDLL" --port 1433 --db "$RUN/draraVel.db" --schema "$ROOT/src/App_Data" > "$RUN/sqlserver.log" 2>&1 &
  echo $! > "$RUN/sqlserver.pid"
fi
COMMSEXE="$ROOT/stubs/CommsService/bin/Debug/net48/CommsService.exe"   # stand-in for the comms service (UDP PING/WAKE, delivers the queue)
[ -f "$COMMSEXE" ] && [ -z "$(find "$ROOT/stubs/CommsService" -name '*.vb' -newer "$COMMSEXE" | head -1)" ] || dotnet build "$ROOT/stubs/CommsService/CommsService.vbproj" -nologo -v:q || exit 1
mono "$COMMSEXE" "$ROOT/src/web.config" > "$RUN/commsservice.log" 2>&1 &
echo $! > "$RUN/commsservice.pid"
fastcgi-mono-server4 /applications=/draraVel:"$ROOT/src" /socket=tcp:127.0.0.1:9000 > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
sed -e "s|@ROOT@|$ROOT|g" -e "s|@RUN@|$RUN|g" "$ROOT/host/nginx.conf.in" > "$RUN/nginx.conf"
nginx -p "$RUN" -c "$RUN/nginx.conf" -g 'daemon off;' > "$RUN/nginx.log" 2>&1 &
echo $! > "$RUN/nginx.pid"

for i in $(seq 1 120); do
  curl -sf -o /dev/null "http://127.0.0.1:8080/draraVel/PleaseWait.aspx" && break
  sleep 1
done
echo "draraVel is at http://127.0.0.1:8080/draraVel/ (logs in $RUN)"
if [ "${1:-}" = --detach ]; then exit 0; fi
trap 'stop; exit 0' INT TERM
wait
