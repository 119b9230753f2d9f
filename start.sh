#!/usr/bin/env bash
# Builds PelviVik and (re)starts it: fastcgi-mono-server4 behind nginx on 127.0.0.1:8080.
set -e
cd "$(dirname "$0")"
dotnet build src/PelviVik.vbproj -nologo -v q
mkdir -p .run
for pid in .run/*.pid; do [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null; rm -f "$pid"; done
sleep 1
nohup fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:9000 > .run/fastcgi.log 2>&1 &
echo $! > .run/fastcgi.pid
nginx -e .run/nginx-error.log -p "$PWD/" -c deploy/nginx.conf
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/test.aspx && break; sleep 1; done
curl -sf -o /dev/null http://127.0.0.1:8080/test.aspx
echo "PelviVik: http://127.0.0.1:8080/test.aspx"
