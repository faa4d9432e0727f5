#!/usr/bin/env bash
# Stops the web-host and SMTP stand-ins that stubs/start.sh started (by their pid files; only those processes).
# The /etc/hosts lines, the CA and what they recorded (stubs/*/run/) stay.
S="$(cd "$(dirname "$0")" && pwd)"
for entry in "$S/webhost/run/webhost.pid:webhost/server.py" "$S/smtp/run/sink.pid:smtp/sink.py"; do
  pidfile="${entry%%:*}"; script="${entry#*:}"
  pid="$(cat "$pidfile" 2>/dev/null)" || continue
  if kill -0 "$pid" 2>/dev/null && grep -q "$script" "/proc/$pid/cmdline"; then
    kill "$pid"
    for _ in $(seq 25); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
  fi
  rm -f "$pidfile"
done
exit 0
