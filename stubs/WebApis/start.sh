#!/usr/bin/env bash
# Starts the web API stand-in on 127.0.0.1: HTTPS on 443 for the host names below, plain HTTP for
# Solnonex (appsettings.json). Makes the certificate once, has the machine and Mono trust it, points
# the names at 127.0.0.1, builds, (re)starts the program in the background and waits until it answers.
set -euo pipefail
cd "$(dirname "$0")"

NAMES="localhost brimezo.test edocumentapitest.mysoft.com.tr integration-test.gai.com.tr integration.gai.com.tr"
for a in auth gibuserlist einvoice earchiveinvoice echeck dealer edespatchinvoice eproducersreceipt; do
  NAMES="$NAMES ${a}restapitest.superentegrator.com ${a}restapi.superentegrator.com"
done

if [ "$(cat cert/names 2>/dev/null)" != "$NAMES" ]; then
  mkdir -p cert
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Program stand-in CA" \
    -keyout cert/ca.key -out cert/ca.crt 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout cert/webapis.key -out cert/webapis.csr 2>/dev/null
  printf 'subjectAltName=%sIP:127.0.0.1\nextendedKeyUsage=serverAuth\n' "$(printf 'DNS:%s,' $NAMES)" > cert/ext
  openssl x509 -req -in cert/webapis.csr -CA cert/ca.crt -CAkey cert/ca.key -CAcreateserial -days 3650 \
    -extfile cert/ext -out cert/webapis.crt 2>/dev/null
  echo "$NAMES" > cert/names
fi
if ! cmp -s cert/ca.crt /usr/local/share/ca-certificates/program-stand-in.crt; then
  mkdir -p /usr/local/share/ca-certificates
  cp cert/ca.crt /usr/local/share/ca-certificates/program-stand-in.crt
  update-ca-certificates >/dev/null 2>&1
  cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
fi
for n in $NAMES; do
  awk -v n="$n" '$1 == "127.0.0.1" { for (i = 2; i <= NF; i++) if ($i == n) f = 1 } END { exit !f }' /etc/hosts \
    || echo "127.0.0.1 $n" >> /etc/hosts
done

dotnet build -c Release -o bin/run --nologo -v q >/dev/null || dotnet build -c Release -o bin/run --nologo -v q
if [ -f webapis.pid ] && kill -0 "$(cat webapis.pid)" 2>/dev/null; then
  kill "$(cat webapis.pid)"
  while kill -0 "$(cat webapis.pid)" 2>/dev/null; do sleep 0.2; done
fi
setsid dotnet bin/run/WebApis.dll </dev/null >webapis.log 2>&1 &
echo $! > webapis.pid

port=$(sed -n 's|.*"Url": "http://127.0.0.1:\([0-9]*\)".*|\1|p' appsettings.json)
for i in $(seq 1 150); do
  kill -0 "$(cat webapis.pid)" 2>/dev/null || { cat webapis.log; echo "WebApis stopped" >&2; exit 1; }
  if (: </dev/tcp/127.0.0.1/443) 2>/dev/null && (: </dev/tcp/127.0.0.1/"$port") 2>/dev/null; then exit 0; fi
  sleep 0.2
done
cat webapis.log; echo "WebApis does not answer" >&2; exit 1
