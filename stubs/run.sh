#!/usr/bin/env bash
# Runs a command against the stand-ins of stubs/: builds them (and the tests, which restore from
# NuGet, before the proxy is set), makes the TLS certificate for www.installer-vendor.example once
# and has Mono trust its CA, lays out a web root (the service status from LICSERVICESTATUS, default
# ONLINE; the stand-in setup.exe), starts the stand-in server on 127.0.0.1, runs the command with
# MONO_IOMAP=all, http_proxy pointing at the server and STUB_WWW naming the web root, and stops the
# server afterwards. Use: bash stubs/run.sh COMMAND [ARGS...]
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
root=$(dirname "$here")
port=${STUB_PORT:-18088}
for project in "$here/Server" "$here/Setup" "$root/src" "$root/tests"; do
  [ -d "$project" ] && dotnet build "$project" -nologo -v q
done

certs=$here/certs
if [ ! -f "$certs/server.pfx" ]; then
  mkdir -p "$certs"
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=IxreLin stub CA $(date +%s%N)" \
    -keyout "$certs/ca.key" -out "$certs/ca.pem" 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=www.installer-vendor.example" \
    -keyout "$certs/server.key" -out "$certs/server.csr" 2>/dev/null
  printf 'subjectAltName=DNS:www.installer-vendor.example\n' > "$certs/server.ext"
  openssl x509 -req -days 3650 -in "$certs/server.csr" -CA "$certs/ca.pem" -CAkey "$certs/ca.key" \
    -CAcreateserial -extfile "$certs/server.ext" -out "$certs/server.pem" 2>/dev/null
  openssl pkcs12 -export -in "$certs/server.pem" -inkey "$certs/server.key" -passout pass: \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out "$certs/server.pfx"
fi
cert-sync --quiet --user "$certs/ca.pem"

www=$(mktemp -d)
mkdir -p "$www/www.vendor.example/api" "$www/www.installer-vendor.example"
printf '%s' "${LICSERVICESTATUS:-ONLINE}" > "$www/www.vendor.example/api/licservicestatus.wri"
printf '<html><body>Download</body></html>\n' > "$www/www.installer-vendor.example/index.html"
cp "$here/Setup/bin/Debug/net48/Setup.exe" "$www/www.installer-vendor.example/setup.exe"

mono "$here/Server/bin/Debug/net48/Server.exe" "$port" "$www" "$certs/server.pfx" &
server=$!
trap 'kill "$server"; rm -rf "$www"' EXIT
until (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do
  kill -0 "$server"
  sleep 0.2
done

MONO_IOMAP=all http_proxy="http://127.0.0.1:$port" STUB_WWW="$www" "$@"
