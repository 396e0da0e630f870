#!/bin/bash
# ./server.sh start: builds and starts the licensing server on http://127.0.0.1:8086/ (nginx in front of
#   fastcgi-mono-server4, app root src/) and the admin server's stand-in on 127.0.0.1:8099.
# ./server.sh stop: stops them.  ./server.sh test: start, run the tests against the server, stop.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
start() {
  dotnet build src/App.vbproj -nologo -v q
  dotnet build stubs/AdminServer/AdminServer.vbproj -nologo -v q
  mkdir -p .run
  mono stubs/AdminServer/bin/AdminServer.exe 8099 >.run/admin.log 2>&1 & echo $! >.run/admin.pid
  fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:9086 >.run/fastcgi.log 2>&1 & echo $! >.run/fastcgi.pid
  nginx -p "$PWD/" -c nginx.conf -e .run/nginx.log
  for i in $(seq 60); do
    curl -sf -o /dev/null "http://127.0.0.1:8086/license.reset.lite.ashx" && return 0
    sleep 1
  done
  echo "the server did not answer"; return 1
}
stop() {
  nginx -p "$PWD/" -c nginx.conf -e .run/nginx.log -s stop 2>/dev/null || true
  for p in fastcgi admin; do [ -f .run/$p.pid ] && kill "$(cat .run/$p.pid)" 2>/dev/null; rm -f .run/$p.pid; done
  return 0
}
case "$1" in
  start) start ;;
  stop) stop ;;
  test)
    stop
    trap stop EXIT
    start
    dotnet build tests/Tests.vbproj -nologo -v q
    mono "$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/Debug/net48/Tests.dll ;;
  *) echo "usage: $0 start|stop|test"; exit 2 ;;
esac
