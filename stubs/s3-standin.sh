#!/usr/bin/env bash
# The S3 stand-in: Amazon S3 itself can't be had here, so moto's S3 server (the Python package
# moto, already installed on these machines) answers S3's REST API on this machine only.
# One server speaks HTTP on SYDAREX_S3_PORT (default 5080); the tests reach it through the
# classes' Proxy property with Amazon-shaped URLs. A second one speaks HTTPS with a self-signed
# certificate on SYDAREX_S3_SSL_PORT (default 5443).
# stubs/s3_standin.py runs it, with two mends that it explains.
# Usage: bash stubs/s3-standin.sh start | stop
set -u
http_port=${SYDAREX_S3_PORT:-5080}
https_port=${SYDAREX_S3_SSL_PORT:-5443}
state=${TMPDIR:-/tmp}/sydarex-s3-standin
serve() { exec python3 "$(dirname "$0")/s3_standin.py" -H localhost "$@"; }
case "${1:-}" in
  start)
    if curl -s -o /dev/null "http://localhost:$http_port/" || curl -sk -o /dev/null "https://localhost:$https_port/"; then
      echo "Port $http_port or $https_port already answers: stop that server first" >&2; exit 1
    fi
    mkdir -p "$state"
    serve -p "$http_port" >"$state/http.log" 2>&1 & echo $! >"$state/http.pid"
    serve -p "$https_port" -s >"$state/https.log" 2>&1 & echo $! >"$state/https.pid"
    for _ in $(seq 1 60); do
      kill -0 "$(cat "$state/http.pid")" 2>/dev/null && kill -0 "$(cat "$state/https.pid")" 2>/dev/null || break
      if curl -s -o /dev/null "http://localhost:$http_port/" && curl -sk -o /dev/null "https://localhost:$https_port/"; then
        echo "S3 stand-in: http://localhost:$http_port (proxy), https://localhost:$https_port"; exit 0
      fi
      sleep 0.5
    done
    echo "S3 stand-in did not answer; see $state/*.log" >&2; exit 1;;
  stop)
    for f in "$state"/http.pid "$state"/https.pid; do [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null; rm -f "$f"; done; exit 0;;
  *) echo "usage: bash stubs/s3-standin.sh start|stop" >&2; exit 2;;
esac
