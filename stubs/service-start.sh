#!/bin/sh
# Starts the logging and firmware service stand-in (stubs/Service) on 127.0.0.1:DAD_SERVICE_PORT
# (default 8088). The product reaches it with http_proxy=http://127.0.0.1:$DAD_SERVICE_PORT. It
# makes a CA and a server certificate for the service's host names in $DAD_SERVICE_DIR (default
# /tmp/dad-service) and has Mono trust the CA for this HOME (cert-sync --user): run the product
# and the tests with the same HOME. Received calls are stored in $DAD_SERVICE_DIR/store (emptied
# here); the firmware served is stubs/Service/DAD-*.hex. service-stop.sh stops it by its PID.
set -e
STUBS=$(cd "$(dirname "$0")" && pwd)
DAD_SERVICE_DIR=${DAD_SERVICE_DIR:-/tmp/dad-service}
DAD_SERVICE_PORT=${DAD_SERVICE_PORT:-8088}
export DAD_SERVICE_PORT
rm -rf "$DAD_SERVICE_DIR/store"
mkdir -p "$DAD_SERVICE_DIR/store"
cd "$DAD_SERVICE_DIR"

dotnet build "$STUBS/Service/Service.vbproj" -nologo -v q >build.log 2>&1 || { cat build.log; exit 1; }

# Each start's CA gets its own name: cert-sync files the BTLS store by subject, and a second CA
# of the same name would replace the first and then be removed with it.
openssl req -x509 -newkey rsa:2048 -nodes -days 7 -subj "/CN=DAD service stand-in CA $(date +%s)" \
    -addext "basicConstraints=critical,CA:true" -addext "keyUsage=critical,keyCertSign,cRLSign" \
    -keyout ca.key -out ca.pem 2>/dev/null
openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout server.key -out server.csr 2>/dev/null
printf 'subjectAltName=DNS:localhost,DNS:dad-logging.example,DNS:dadapp.example,DNS:service.example,DNS:logging-service.example\nextendedKeyUsage=serverAuth\n' >server.ext
openssl x509 -req -in server.csr -CA ca.pem -CAkey ca.key -CAcreateserial -days 7 -extfile server.ext \
    -out server.pem 2>/dev/null
openssl pkcs12 -export -legacy -in server.pem -inkey server.key -out server.pfx -passout pass:
cert-sync --user ca.pem >cert-sync.log 2>&1 || { cat cert-sync.log; exit 1; }

nohup mono "$STUBS/Service/bin/Debug/net48/Service.exe" store "$(ls "$STUBS"/Service/DAD-*.hex | head -n 1)" server.pfx \
    >service.log 2>&1 &
echo $! >service.pid
i=0
until grep -q "service stand-in on" service.log 2>/dev/null; do
    i=$((i + 1)); [ $i -le 100 ] && kill -0 "$(cat service.pid)" 2>/dev/null || { cat service.log >&2; exit 1; }
    sleep 0.1
done
echo "service stand-in on 127.0.0.1:$DAD_SERVICE_PORT (PID $(cat service.pid)); use http_proxy=http://127.0.0.1:$DAD_SERVICE_PORT"
