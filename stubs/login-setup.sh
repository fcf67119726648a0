#!/bin/bash
# Sets up the stand-in for the Office 365 sign-in (login.microsoftonline.com): local CA trusted by Mono, server
# certificate, hosts entry. Run as root; idempotent. "login-setup.sh start" also builds and starts LoginEndpoint.
set -e
S=$(dirname "$(readlink -f "$0")"); D=/var/lib/zendavia/login; H=login.microsoftonline.com
mkdir -p $D; cd $D
if [ ! -f ca.crt ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=ZendaVia Test CA $(date +%s)" -keyout ca.key -out ca.crt \
    -addext basicConstraints=critical,CA:TRUE -addext keyUsage=critical,keyCertSign,cRLSign
  rm -f login.crt
fi
if [ ! -f login.pfx ] || [ ! -f login.crt ]; then
  openssl req -newkey rsa:2048 -nodes -subj "/CN=$H" -keyout login.key -out login.csr
  printf "subjectAltName=DNS:$H\nbasicConstraints=CA:FALSE\nkeyUsage=digitalSignature,keyEncipherment\nextendedKeyUsage=serverAuth\n" > ext.cnf
  openssl x509 -req -in login.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 -sha256 -extfile ext.cnf -out login.crt
  openssl pkcs12 -export -in login.crt -inkey login.key -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out login.pfx
fi
if ! cmp -s ca.crt /usr/local/share/ca-certificates/zendavia-login.crt; then
  cp ca.crt /usr/local/share/ca-certificates/zendavia-login.crt
  update-ca-certificates
fi
grep -q " $H" /etc/hosts || echo "127.0.0.1 $H" >> /etc/hosts
if [ "$1" = start ] && ! (exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null; then
  dotnet build -nologo -v q "$S/LoginEndpoint/LoginEndpoint.vbproj" >/dev/null
  E=$(ls $S/LoginEndpoint/bin/*/net48/LoginEndpoint.exe | head -1)
  nohup mono "$E" $D/login.pfx > $D/endpoint.log 2>&1 &
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null && exit 0; sleep 0.2; done
  echo "LoginEndpoint did not start, see $D/endpoint.log" >&2; exit 1
fi
