#!/usr/bin/env bash
# Makes the run's test certificates (not committed), trusts the test CA and points the stand-in
# cloud's host names at this machine. Idempotent; needs root for the trust store and /etc/hosts.
#   certs/ca.crt         test CA, added to the system trust store
#   certs/server.pfx     password "dnc-test": broker, notification-server and cloud stand-ins
set -euo pipefail
cd "$(dirname "$0")/.."
mkdir -p certs
if [ ! -f certs/server.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=DNC test CA" \
    -keyout certs/ca.key -out certs/ca.crt 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout certs/server.key -out certs/server.csr 2>/dev/null
  printf 'subjectAltName=DNS:localhost,DNS:iot-hub.example,DNS:remote-api.example,IP:127.0.0.1\nextendedKeyUsage=serverAuth,clientAuth\n' > certs/ext.cnf
  openssl x509 -req -in certs/server.csr -CA certs/ca.crt -CAkey certs/ca.key -CAcreateserial -days 30 \
    -extfile certs/ext.cnf -out certs/server.crt 2>/dev/null
  openssl pkcs12 -export -inkey certs/server.key -in certs/server.crt -certfile certs/ca.crt \
    -passout pass:dnc-test -out certs/server.pfx
fi
# One trusted CA per checkout, so two checkouts on one machine do not replace each other's.
cp certs/ca.crt "/usr/local/share/ca-certificates/dnc-test-ca-$(pwd | md5sum | cut -c1-8).crt"
update-ca-certificates >/dev/null 2>&1
grep -q "iot-hub.example" /etc/hosts || echo "127.0.0.1 iot-hub.example remote-api.example" >> /etc/hosts
