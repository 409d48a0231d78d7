#!/usr/bin/env bash
# Builds the example site and serves it at http://localhost:8080/Default.aspx; Ctrl-C stops both servers.
set -e
site=$(cd "$(dirname "$0")" && pwd)
dotnet build "$site/Example.vbproj" -nologo -v q
scratch=$(mktemp -d)
mkdir -p "$scratch/tmp"
fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:9000 &
fastcgi=$!
nginx -p "$scratch" -c "$site/nginx.conf" &
web=$!
trap 'kill $fastcgi $web 2>/dev/null; wait; rm -rf "$scratch"' EXIT
trap 'exit 0' INT TERM
echo "Serving http://localhost:8080/Default.aspx (Ctrl-C stops)"
wait
