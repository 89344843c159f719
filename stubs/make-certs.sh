#!/usr/bin/env bash
# Makes, when missing, a throwaway CA and a server certificate for the local stand-ins (names
# localhost, 127.0.0.1, api.erp-vendor.example), makes Mono trust the CA for this user, and leaves
# server.cer/server.pvk in Mono's httplistener folder, where StandInServer copies them per port.
set -euo pipefail
dir="${XDG_CONFIG_HOME:-$HOME/.config}/.mono/httplistener"
mkdir -p "$dir"
cd "$dir"
if [ ! -f server.pvk ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=TeltaDex stand-in CA" \
    -keyout ca.key -out ca.crt -addext "basicConstraints=critical,CA:TRUE" >/dev/null 2>&1
  openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout server.key -out server.csr >/dev/null 2>&1
  printf 'subjectAltName=DNS:localhost,IP:127.0.0.1,DNS:api.erp-vendor.example\nbasicConstraints=CA:FALSE\n' > server.ext
  openssl x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 -extfile server.ext -out server.crt >/dev/null 2>&1
  openssl x509 -in server.crt -outform DER -out server.cer
  openssl rsa -in server.key -outform PVK -pvk-none -out server.pvk >/dev/null 2>&1
fi
cert-sync --user ca.crt >/dev/null
