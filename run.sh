#!/usr/bin/env bash
# run.sh: install | build | start | stop | test  (see README.md)
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/.run
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

install() {
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y \
    mono-devel mono-fastcgi-server4 nginx-light postgresql postgresql-contrib curl
}

build() {
  dotnet build "$ROOT/src/torvelin.vbproj" -nologo -v q
  for p in "$ROOT"/stubs/*/*.vbproj; do [ -f "$p" ] && dotnet build "$p" -nologo -v q; done
  return 0
}

start() {
  build
  mkdir -p "$RUN"
  [ ! -f "$ROOT/stubs/SqlServer/pg.sh" ] || bash "$ROOT/stubs/SqlServer/pg.sh" start
  [ ! -f "$ROOT/stubs/Services/run.sh" ] || bash "$ROOT/stubs/Services/run.sh" start
  if [ ! -f "$RUN/mono.pid" ] || ! kill -0 "$(cat "$RUN/mono.pid")" 2>/dev/null; then
    (cd "$ROOT/src" && exec nohup fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:9000 \
      </dev/null >"$RUN/mono.log" 2>&1) &
    echo $! >"$RUN/mono.pid"
  fi
  sed "s#@ROOT@#$ROOT#g" "$ROOT/nginx.conf" >"$RUN/nginx.conf"
  [ -f "$RUN/nginx.pid" ] && kill -0 "$(cat "$RUN/nginx.pid")" 2>/dev/null || nginx -c "$RUN/nginx.conf" -p "$RUN" </dev/null >/dev/null 2>&1
  for i in $(seq 1 60); do
    curl -s -o /dev/null -m 30 http://127.0.0.1:8080/Login.aspx && { echo "site at http://127.0.0.1:8080/"; return 0; }
    sleep 1
  done
  echo "site did not answer; see .run/mono.log"; return 1
}

stop() {
  [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
  # fastcgi-mono-server4 does not end on SIGTERM
  [ -f "$RUN/mono.pid" ] && kill -KILL "$(cat "$RUN/mono.pid")" 2>/dev/null || true
  rm -f "$RUN/nginx.pid" "$RUN/mono.pid"
  [ -f "$ROOT/stubs/Services/run.sh" ] && bash "$ROOT/stubs/Services/run.sh" stop || true
  [ -f "$ROOT/stubs/SqlServer/pg.sh" ] && bash "$ROOT/stubs/SqlServer/pg.sh" stop || true
}

test() {
  start
  dotnet build "$ROOT/tests/tests.vbproj" -nologo -v q
  set -o pipefail
  rc=0
  mono "$ROOT/tests/bin/xunit.console.exe" "$ROOT/tests/bin/tests.dll" -noshadow -parallel none "$@" | tee "$RUN/tests.log" || rc=$?
  stop
  # the plain closing line: N passed, N failed
  sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$RUN/tests.log" |
    awk '{print $1-$2-$3-$4 " passed, " $2+$3 " failed, " $4 " skipped"; if ($1 == 0) exit 1}' || rc=1
  return $rc
}

cmd=${1:-}; [ $# -gt 0 ] && shift
case "$cmd" in
  install|build|start|stop|test) "$cmd" "$@" ;;
  *) echo "usage: bash run.sh install|build|start|stop|test"; exit 2 ;;
esac
