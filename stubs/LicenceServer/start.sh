#!/usr/bin/env bash
# Starts the licence-server stand-in (server.py) in the background on https://localhost:8443/,
# after making its self-signed certificate for localhost once and having Mono trust it.
set -e
here=$(cd "$(dirname "$0")" && pwd)
state="${XDG_STATE_HOME:-$HOME/.local/state}/rental-licence-standin"
mkdir -p "$state"
if [ ! -f "$state/cert.pem" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -keyout "$state/key.pem" -out "$state/cert.pem" -days 3650 \
    -subj "/CN=localhost" -addext "subjectAltName=DNS:localhost,IP:127.0.0.1" 2>/dev/null
  cert-sync --user "$state/cert.pem" >/dev/null
fi
if ! (exec 3<>/dev/tcp/127.0.0.1/8443) 2>/dev/null; then
  nohup python3 "$here/server.py" "$state" 8443 >"$state/server.log" 2>&1 &
  sleep 1
fi
