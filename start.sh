#!/usr/bin/env bash
# Builds PelviVik and (re)starts it: fastcgi-mono-server4 behind nginx on 127.0.0.1:8080,
# and the certificate server stand-in (stubs/CertificateServer) on 127.0.0.1:8081.
set -e
cd "$(dirname "$0")"
dotnet build src/PelviVik.vbproj -nologo -v q
dotnet build stubs/CertificateServer -nologo -v q
mkdir -p .run
for pid in .run/*.pid; do [ -f "$pid" ] && { kill "$(cat "$pid")" 2>/dev/null || true; }; rm -f "$pid"; done
sleep 1
nohup fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:9000 > .run/fastcgi.log 2>&1 &
echo $! > .run/fastcgi.pid
nohup mono stubs/CertificateServer/bin/CertificateServer.exe > .run/certificate-server.log 2>&1 &
echo $! > .run/certificate-server.pid
nginx -e .run/nginx-error.log -p "$PWD/" -c deploy/nginx.conf
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/test.aspx && break; sleep 1; done
curl -sf -o /dev/null http://127.0.0.1:8080/test.aspx
echo "PelviVik: http://127.0.0.1:8080/test.aspx"
