#!/usr/bin/env bash
# Makes the HTTPS certificate of the Exchange stand-in's UploadItems endpoint (ExchangeStandIn.exe
# serve) for localhost, signed by a CA of its own that this machine and Mono then trust (the
# system store through update-ca-certificates, Mono's store through cert-sync).
set -eu
dir=/usr/local/share/exchange-standin
[ -f "$dir/localhost.pfx" ] && exit 0
command -v openssl >/dev/null || { apt-get update && apt-get install -y openssl; }
mkdir -p "$dir"
cd "$dir"
openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Exchange stand-in CA" -keyout ca.key -out ca.crt 2>/dev/null
openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout localhost.key -out localhost.csr 2>/dev/null
printf 'subjectAltName=DNS:localhost,IP:127.0.0.1\nextendedKeyUsage=serverAuth\n' > localhost.ext
openssl x509 -req -in localhost.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 -extfile localhost.ext -out localhost.crt 2>/dev/null
# Mono reads PKCS#12 with SHA-1/3DES protection only.
openssl pkcs12 -export -in localhost.crt -inkey localhost.key -passout pass:standin \
  -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out localhost.pfx
cp ca.crt /usr/local/share/ca-certificates/exchange-standin-ca.crt
update-ca-certificates >/dev/null
# Debian's ca-certificates-mono hook runs cert-sync; without it, sync the whole bundle here.
[ -x /etc/ca-certificates/update.d/mono-keystore ] || cert-sync --quiet /etc/ssl/certs/ca-certificates.crt
