#!/usr/bin/env bash
# Builds the site and serves it at http://localhost:8080 until stopped.
set -e
cd "$(dirname "$0")"
dotnet build src
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 & fcgi=$!
nginx -p "$PWD/" -c nginx.conf -e stderr -g 'daemon off;' & web=$!
trap 'kill $fcgi $web 2>/dev/null' EXIT
trap exit INT TERM
wait
