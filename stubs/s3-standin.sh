#!/usr/bin/env bash
# The S3 stand-in: Amazon S3 itself can't be had here, so moto's S3 server (the Python package
# moto, already installed on these machines) answers S3's REST API on this machine only.
# One server speaks HTTP on SYDAREX_S3_PORT (default 5080); the tests reach it through the
# classes' Proxy property with Amazon-shaped URLs. A second one speaks HTTPS with a self-signed
# certificate on SYDAREX_S3_SSL_PORT (default 5443).
# The server closes every connection after its response. Since it is reached as a proxy, it says
# so with Proxy-Connection too, the header a proxy's client (Mono's HttpWebRequest) reads.
# Usage: bash stubs/s3-standin.sh start | stop
set -u
http_port=${SYDAREX_S3_PORT:-5080}
https_port=${SYDAREX_S3_SSL_PORT:-5443}
state=${TMPDIR:-/tmp}/sydarex-s3-standin
serve() {
  python3 -c '
import moto.server, werkzeug.serving
send_header = werkzeug.serving.WSGIRequestHandler.send_header
def send_header_as_proxy(self, keyword, value):
    send_header(self, keyword, value)
    if keyword == "Connection":
        send_header(self, "Proxy-Connection", value)
werkzeug.serving.WSGIRequestHandler.send_header = send_header_as_proxy
moto.server.main()' -H localhost "$@"
}
case "${1:-}" in
  start)
    mkdir -p "$state"
    serve -p "$http_port" >"$state/http.log" 2>&1 & echo $! >"$state/http.pid"
    serve -p "$https_port" -s >"$state/https.log" 2>&1 & echo $! >"$state/https.pid"
    for _ in $(seq 1 60); do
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
