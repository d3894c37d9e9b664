#!/usr/bin/env bash
# Starts the stand-in for the Panther device behind its radio coordinator (panther_device.py) on
# the serial port PORT (e.g. COM3), which appears as the link PORT in WORKDIR, the program's
# working folder. Builds the LD_PRELOAD shim (ptyshim.c) that Mono's SerialPort needs on a
# pseudo-terminal, if missing or older than its source.
#
# Usage: start-device.sh WORKDIR PORT
# Prints one line on stdout: the shim's path, to run the program with LD_PRELOAD=<that path>.
# The device runs in the background; its pid is in WORKDIR/.PORT.pid and its log in
# WORKDIR/.PORT.log. Stop it with: kill "$(cat WORKDIR/.PORT.pid)" (that also removes the port).
set -euo pipefail
if [ $# -ne 2 ]; then
  echo "usage: $0 WORKDIR PORT" >&2
  exit 2
fi
here=$(cd "$(dirname "$0")" && pwd)
workdir=$(cd "$1" && pwd)
port=$2

shim="$here/bin/libptyshim.so"
if [ ! -f "$shim" ] || [ "$here/ptyshim.c" -nt "$shim" ]; then
  mkdir -p "$here/bin"
  gcc -shared -fPIC -O2 -Wall -o "$shim.tmp" "$here/ptyshim.c" -ldl
  mv -f "$shim.tmp" "$shim"
fi

pidfile="$workdir/.$port.pid"
if [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; then
  echo "a device is already running on $workdir/$port (pid $(cat "$pidfile"))" >&2
  exit 1
fi

ready="$workdir/.$port.ready"
rm -f "$ready"
setsid python3 "$here/panther_device.py" --workdir "$workdir" --port "$port" \
  --log "$workdir/.$port.log" --ready "$ready" </dev/null >/dev/null 2>&1 &
pid=$!
echo "$pid" > "$pidfile"

for _ in $(seq 1 200); do
  [ -f "$ready" ] && break
  if ! kill -0 "$pid" 2>/dev/null; then
    echo "device stand-in failed to start; log:" >&2
    tail -n 20 "$workdir/.$port.log" >&2 || true
    exit 1
  fi
  sleep 0.05
done
if [ ! -f "$ready" ]; then
  echo "device stand-in did not get ready in 10 s" >&2
  exit 1
fi
rm -f "$ready"
echo "$shim"
