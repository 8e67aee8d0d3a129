#!/usr/bin/env bash
# Builds the example and serves it at http://127.0.0.1:$PORT/Default.aspx (PORT 8080 by default):
# fastcgi-mono-server4 runs example/ on 127.0.0.1:$FASTCGI_PORT (9000 by default), nginx passes
# requests to it. Serves until stopped (Ctrl-C), then stops both.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
port="${PORT:-8080}"
fastcgi_port="${FASTCGI_PORT:-9000}"
dotnet build "$here/example.vbproj"
run="$(mktemp -d)"
chmod 755 "$run"
sed -e "s|@PORT@|$port|; s|@FASTCGI_PORT@|$fastcgi_port|; s|@ROOT@|$here|" "$here/nginx.conf" > "$run/nginx.conf"
fastcgi-mono-server4 /applications=/:"$here" /socket=tcp:127.0.0.1:"$fastcgi_port" &
fastcgi=$!
nginx -p "$run" -c "$run/nginx.conf" &
web=$!
trap 'exit' INT TERM
trap 'kill $fastcgi $web 2>/dev/null; wait; rm -rf "$run"' EXIT
echo "Serving http://127.0.0.1:$port/Default.aspx"
wait -n
