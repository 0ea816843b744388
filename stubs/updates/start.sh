#!/usr/bin/env bash
# Stand-in for the update server: serves a folder over HTTPS on 127.0.0.1:443 as updates.example
# (the hosts file points that name at 127.0.0.1). Makes a certificate authority and a certificate
# for updates.example in pki/ where none exists, and adds the authority to Mono's trust store of
# this user (cert-sync --user), so that Remote's HTTPS download trusts the server. Each authority
# has a name of its own (the store files it by name) and an RSA key (cert-sync takes an EC
# authority for one it already has once the store holds any).
# Usage: start.sh DIR; it runs in the foreground (stop it with kill).
# start.sh --make-pki only makes the certificates and trusts the authority.
set -e
cd "$(dirname "$0")"
mkdir -p pki
if [ ! -f pki/server.crt ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 \
    -subj "/CN=updates-stand-in-ca-$(date +%s%N)" -addext basicConstraints=critical,CA:TRUE \
    -addext keyUsage=critical,keyCertSign,cRLSign -keyout pki/ca.key -out pki/ca.crt 2>/dev/null
  openssl req -newkey ec -pkeyopt ec_paramgen_curve:prime256v1 -nodes -subj /CN=updates.example \
    -keyout pki/server.key -out pki/server.csr 2>/dev/null
  printf 'subjectAltName=DNS:updates.example\nextendedKeyUsage=serverAuth\n' > pki/ext
  openssl x509 -req -in pki/server.csr -CA pki/ca.crt -CAkey pki/ca.key -CAcreateserial \
    -days 3650 -extfile pki/ext -out pki/server.crt 2>/dev/null
fi
cert-sync --user pki/ca.crt >/dev/null
[ "${1:-}" != --make-pki ] || exit 0
exec python3 - "$(cd "$1" && pwd)" <<'PY'
import functools, http.server, ssl, sys
handler = functools.partial(http.server.SimpleHTTPRequestHandler, directory=sys.argv[1])
server = http.server.ThreadingHTTPServer(("127.0.0.1", 443), handler)
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain("pki/server.crt", "pki/server.key")
server.socket = context.wrap_socket(server.socket, server_side=True)
server.serve_forever()
PY
