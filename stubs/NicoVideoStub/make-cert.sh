#!/usr/bin/env bash
# Stand-in for the site's servers (see README): makes the certificate that the stand-in shows for
# secure.nicovideo.jp, signed by a CA of its own, and has Mono trust that CA for this user.
# Generated into cert/ (not tracked); an existing certificate is kept.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p cert
cd cert
if [ ! -f server.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -keyout ca.key -out ca.pem \
    -subj "/CN=NicoVideoStub CA $(date +%s%N)" -addext "basicConstraints=critical,CA:TRUE" \
    -addext "keyUsage=critical,keyCertSign,cRLSign" 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -keyout server.key -out server.csr -subj "/CN=secure.nicovideo.jp" 2>/dev/null
  printf 'subjectAltName=DNS:secure.nicovideo.jp\nextendedKeyUsage=serverAuth\nbasicConstraints=CA:FALSE\n' > server.ext
  openssl x509 -req -in server.csr -CA ca.pem -CAkey ca.key -CAcreateserial -days 825 \
    -extfile server.ext -out server.pem 2>/dev/null
  openssl pkcs12 -export -out server.pfx -inkey server.key -in server.pem -passout pass: \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
fi
cert-sync --quiet --user ca.pem
