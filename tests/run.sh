#!/bin/bash
# Builds, starts ./start.sh, runs the tests against it and stops what it started.
cd "$(dirname "$0")/.." && dotnet build src/App.vbproj || exit 1
set -m
./start.sh &
trap "kill -- -$!" EXIT
for i in $(seq 60); do curl -sf localhost/m3u_playlist_responser.aspx >/dev/null && break; sleep 1; done
dotnet test tests
