#!/usr/bin/env bash
# Stand-in (not part of the product) for the site's outside HTTP services: stubs/Services/run.sh start|stop
# Runs bin/Services.dll on 127.0.0.1:8091 (the proxy src/Web.config names); pid .run/services.pid,
# log .run/services.log, orders .run/orders.txt.
set -euo pipefail
HERE="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
REPO="$(cd "$HERE/../.." && pwd)"
RUN="$REPO/.run"
PIDFILE="$RUN/services.pid"
DLL="$HERE/bin/Services.dll"
PORT=8091

start() {
  mkdir -p "$RUN"
  if [ ! -f "$DLL" ] || [ -n "$(find "$HERE" -maxdepth 1 -name '*.vb' -newer "$DLL")" ]; then
    dotnet build "$HERE/Services.vbproj" -nologo -v q >/dev/null
  fi
  if [ -f "$PIDFILE" ] && kill -0 "$(cat "$PIDFILE")" 2>/dev/null; then
    echo "services stand-in already running (pid $(cat "$PIDFILE"))"; return 0
  fi
  nohup dotnet "$DLL" "$PORT" "$RUN/orders.txt" >"$RUN/services.log" 2>&1 &
  echo $! >"$PIDFILE"
  for _ in $(seq 1 50); do
    if (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null; then echo "services stand-in on 127.0.0.1:$PORT"; return 0; fi
    sleep 0.2
  done
  echo "services stand-in failed to start; see $RUN/services.log" >&2; exit 1
}

stop() {
  if [ -f "$PIDFILE" ]; then
    pid="$(cat "$PIDFILE")"
    if kill -0 "$pid" 2>/dev/null; then kill "$pid"; fi
    rm -f "$PIDFILE"
  fi
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
