#!/usr/bin/env bash
# Shared helpers for scripts/check.sh and scripts/start.sh: install what the machine lacks, start a
# private PostgreSQL on a free local port and an Xvfb display. Source it; it sets PGPORT, PGHOST,
# DISPLAY and H7670DK_PGDIR.
set -euo pipefail
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
PGBIN=/usr/lib/postgresql/15/bin

h7670dk_install() {
  local need=() p
  for p in mono-complete xvfb xdotool xclip postgresql fonts-noto-cjk; do
    dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
  done
  if [ ${#need[@]} -gt 0 ]; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${need[@]}"
  fi
}

h7670dk_free_port() {
  local p=$1
  while (echo >/dev/tcp/127.0.0.1/$p) 2>/dev/null; do p=$((p + 1)); done
  echo $p
}

# Starts PostgreSQL in the folder $1 (made on first use), trusting local users, on port $2 or a
# free one.
h7670dk_start_pg() {
  H7670DK_PGDIR=$1
  export PGPORT=${2:-$(h7670dk_free_port 55432)} PGHOST=127.0.0.1 PGUSER=postgres
  if [ ! -f "$H7670DK_PGDIR/PG_VERSION" ]; then
    mkdir -p "$H7670DK_PGDIR" && chown postgres "$H7670DK_PGDIR"
    runuser -u postgres -- "$PGBIN/initdb" -D "$H7670DK_PGDIR" -A trust -U postgres -E UTF8 >/dev/null
  fi
  runuser -u postgres -- "$PGBIN/pg_ctl" -D "$H7670DK_PGDIR" -l "$H7670DK_PGDIR/server.log" -w \
    -o "-p $PGPORT -k $H7670DK_PGDIR -c listen_addresses=127.0.0.1" start >/dev/null
}

h7670dk_stop_pg() {
  runuser -u postgres -- "$PGBIN/pg_ctl" -D "$H7670DK_PGDIR" -m fast stop >/dev/null 2>&1 || true
}

# Starts Xvfb on a free display number and exports DISPLAY.
h7670dk_start_xvfb() {
  local n=90
  while [ -e /tmp/.X$n-lock ]; do n=$((n + 1)); done
  Xvfb :$n -screen 0 1280x1024x24 -nolisten tcp >/dev/null 2>&1 &
  H7670DK_XVFB=$!
  export DISPLAY=:$n
  for _ in $(seq 50); do [ -e /tmp/.X11-unix/X$n ] && return 0; sleep 0.1; done
}
