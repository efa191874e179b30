#!/usr/bin/env bash
# Makes a self-signed certificate for mm.inmobile.dk in folder $1 (cert.pem, cert.pfx with an empty
# password, in the PBE that Mono reads) and lets Mono trust it for this user. Never committed.
set -euo pipefail
dir=${1:?usage: make-cert.sh FOLDER}
mkdir -p "$dir"
openssl req -x509 -newkey rsa:2048 -nodes -days 7 -subj "/CN=mm.inmobile.dk" \
  -addext "subjectAltName=DNS:mm.inmobile.dk" -keyout "$dir/key.pem" -out "$dir/cert.pem" 2>/dev/null
openssl pkcs12 -export -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 \
  -in "$dir/cert.pem" -inkey "$dir/key.pem" -out "$dir/cert.pfx" -passout pass:
# cert-sync names a trusted certificate by its subject hash: drop an older one of the same name first.
rm -f "$HOME/.config/.mono/new-certs/Trust/$(openssl x509 -noout -hash -in "$dir/cert.pem").0"
cert-sync --user "$dir/cert.pem" >/dev/null
