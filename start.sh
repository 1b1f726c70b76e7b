#!/bin/sh
# Serves src/ on port 80: nginx in front, Mono's FastCGI server running the page.
cd "$(dirname "$0")" && mkdir -p run || exit 1
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 >run/fastcgi.log 2>&1 &
trap 'kill $! 2>/dev/null' EXIT INT TERM
nginx -p "$PWD/" -c nginx.conf -g 'daemon off;'
