#!/usr/bin/env bash
# Stand-in for the vendor's VPN server: Debian's openvpn in server mode on 127.0.0.1:1194 (udp).
# Makes a certificate authority and a server certificate in pki/ where none exists, and checks
# each client's account and MD5 password against the management server stand-in's accounts file.
# Usage: start.sh [accounts-dir]; it runs in the foreground (stop it with kill).
# start.sh --make-pki only makes the certificates.
set -e
cd "$(dirname "$0")"
mkdir -p pki
if [ ! -f pki/server.crt ]; then
  openssl req -x509 -newkey ec -pkeyopt ec_paramgen_curve:prime256v1 -nodes -days 3650 \
    -subj /CN=stand-in-ca -keyout pki/ca.key -out pki/ca.crt 2>/dev/null
  openssl req -newkey ec -pkeyopt ec_paramgen_curve:prime256v1 -nodes -subj /CN=server \
    -keyout pki/server.key -out pki/server.csr 2>/dev/null
  printf 'extendedKeyUsage=serverAuth\nkeyUsage=digitalSignature,keyAgreement\n' > pki/ext
  openssl x509 -req -in pki/server.csr -CA pki/ca.crt -CAkey pki/ca.key -CAcreateserial \
    -days 3650 -extfile pki/ext -out pki/server.crt 2>/dev/null
fi
[ "${1:-}" != --make-pki ] || exit 0
dir=$(cd "${1:-../server}" && pwd)
exec openvpn --config server.conf \
  --auth-user-pass-verify "$(command -v python3) $PWD/../server/server.py --dir $dir --verify" via-file
