#!/usr/bin/env bash
# Readies this machine for the tests and the program (as root; safe to run again): installs what is
# missing, starts PostgreSQL with database dorronor and its schema, and starts the stand-in for the
# quote feed and the exchange-rate calculator (stubs/) on this machine.
set -euo pipefail
cd "$(dirname "$0")"
need=
for p in mono-complete xvfb postgresql sqlite3 openssl; do dpkg -s $p >/dev/null 2>&1 || need="$need $p"; done
if [ -n "$need" ]; then apt-get update -qq; DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null; fi

# PostgreSQL, with the password that Form1.tmpCaja logs in with.
service postgresql start >/dev/null
password=$(sed -n 's/.*str.Password = "\(.*\)"/\1/p' src/Form1.vb)
echo "alter user postgres password :'pw'" | su postgres -c "psql -q -v pw='$password'"
su postgres -c "psql -Atc \"select 1 from pg_database where datname = 'dorronor'\"" | grep -q 1 ||
  su postgres -c "createdb dorronor"
su postgres -c "PGOPTIONS=-cclient_min_messages=warning psql -q -d dorronor" <src/sql/dorronor.sql

# The two outside hosts point at this machine, where the stand-in serves them.
grep -q ' kds.kitco.com' /etc/hosts || echo '127.0.0.1 kds.kitco.com www.google.com' >>/etc/hosts
dotnet build stubs -v q -nologo >/dev/null
# One certificate a machine, outside the checkout: Mono trusts only the first one of a name.
certs=/usr/local/share/quote-stub
if [ ! -f $certs/cert.pfx ]; then
  mkdir -p $certs
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=kds.kitco.com \
    -addext subjectAltName=DNS:kds.kitco.com -keyout $certs/key.pem -out $certs/cert.pem 2>/dev/null
  openssl pkcs12 -export -in $certs/cert.pem -inkey $certs/key.pem -out $certs/cert.pfx -passout pass: \
    -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1
  cert-sync --quiet $certs/cert.pem
fi
out=stubs/bin/Debug/net48
pkill -f QuoteStub.exe && sleep 1 || true
setsid nohup mono $out/QuoteStub.exe stubs/quotes.txt $certs/cert.pfx >$out/stub.log 2>&1 </dev/null &
for i in $(seq 50); do (: </dev/tcp/127.0.0.1/49234) 2>/dev/null && exit 0; sleep 0.2; done
cat $out/stub.log; exit 1
