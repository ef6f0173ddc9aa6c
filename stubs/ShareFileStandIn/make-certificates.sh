#!/usr/bin/env bash
# STAND-IN setup: makes a CA and a certificate for *.sf-api.com for the ShareFile API stand-in,
# has the machine (and Mono, through ca-certificates-mono) trust the CA, and writes the
# certificate with its key as the PKCS12 file that ShareFileServer loads. Run as root. Nothing
# made here is committed; an existing certificate is kept.
set -euo pipefail
out=/usr/local/share/sf-standin
[ -f "$out/standin.pfx" ] && [ -f /usr/local/share/ca-certificates/sf-standin-ca.crt ] && exit 0
mkdir -p "$out"
cd "$out"
openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=ShareFile stand-in CA" \
  -keyout ca.key -out ca.crt 2>/dev/null
openssl req -newkey rsa:2048 -nodes -subj "/CN=*.sf-api.com" -keyout leaf.key -out leaf.csr 2>/dev/null
printf 'subjectAltName=DNS:*.sf-api.com\nextendedKeyUsage=serverAuth\n' > leaf.ext
openssl x509 -req -in leaf.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 \
  -extfile leaf.ext -out leaf.crt 2>/dev/null
# Mono cannot read OpenSSL 3's default PKCS12 encryption.
openssl pkcs12 -export -in leaf.crt -inkey leaf.key -out standin.pfx -passout pass:standin \
  -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
cp ca.crt /usr/local/share/ca-certificates/sf-standin-ca.crt
update-ca-certificates >/dev/null
