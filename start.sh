#!/bin/bash
# Builds the site and serves it at http://127.0.0.1:${PORT:-8080}/ until this script is ended.
set -e
cd "$(dirname "$0")"
PORT=${PORT:-8080}
FCGI=$((PORT + 1))
run=$(mktemp -d)
dotnet build src
sed "s|PORT|$PORT|; s|FCGI|$FCGI|; s|SITE|$PWD/src|" nginx.conf > $run/nginx.conf
trap 'kill $(jobs -p); rm -r $run' EXIT
fastcgi-mono-server4 /applications=/:$PWD/src /socket=tcp:127.0.0.1:$FCGI &
nginx -c $run/nginx.conf -g "pid $run/nginx.pid; daemon off;" &
wait
