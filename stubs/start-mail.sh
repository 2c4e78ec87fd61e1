#!/usr/bin/env bash
# Mail and DNS stand-ins for Emailer's tests (not real servers). Run by test.sh inside its private
# network and mount namespace, never on the machine itself: makes a certificate for localhost/127.0.0.1,
# trusts it in this namespace only (system bundle and Mono's store, bind-mounted copies), points
# /etc/resolv.conf at dnsmasq serving a small zone (py.erp.test authoritatively, so ANY gets no records
# there, as many servers answer it), and starts the SMTP stand-in (stubs/Smtp) on port 2525, user
# erp@erp.test, password clave, refusing recipients outside erp.test, writing mail to /tmp/erp-mail/mail.
# Usage: start-mail.sh start|stop
set -euo pipefail
[ -n "${ERP_IN_NS:-}" ] || { echo "start-mail.sh runs only inside test.sh's namespace"; exit 1; }
run=/tmp/erp-mail smtp="$(cd "$(dirname "$0")" && pwd)/Smtp/bin/Debug/net10.0/Smtp.dll"
if [ "${1:-}" = stop ]; then
  for p in "$run"/*.pid; do [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null || true; done; exit 0
fi
mkdir -p $run; mount -t tmpfs erp-mail $run; mkdir $run/mail; cd $run
openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=localhost -keyout key.pem -out cert.pem \
  -addext subjectAltName=DNS:localhost,IP:127.0.0.1 2>/dev/null
cat /etc/ssl/certs/ca-certificates.crt cert.pem > ca.crt; mount --bind ca.crt /etc/ssl/certs/ca-certificates.crt
store=$(readlink -f /usr/share/.mono)  # Mono's machine store (a link to /etc/mono/certstore on Debian)
cp -a "$store" mono; mount --bind mono "$store"; mountpoint -q "$store"; cert-sync --quiet ca.crt >/dev/null
# DnsClient under Mono takes name servers only from non-loopback interfaces: one with no address suffices.
ip link add erp0 type veth peer name erp1; ip link set erp0 up; ip link set erp1 up
echo 'nameserver 127.0.0.1' > resolv.conf; mount --bind resolv.conf /etc/resolv.conf
cat > dns.conf <<CONF
listen-address=127.0.0.1
bind-interfaces
no-resolv
no-hosts
local=/erp.test/
host-record=correo.erp.test,127.0.0.1,::1
mx-host=erp.test,correo.erp.test,10
auth-zone=py.erp.test
auth-server=ns.erp.test
mx-host=py.erp.test,correo.erp.test,10
pid-file=$run/dnsmasq.pid
CONF
dnsmasq -C dns.conf
# Mono's System.Net.Mail speaks only TLS 1.0 on STARTTLS: let the stand-in's OpenSSL accept it.
printf 'openssl_conf=a\n[a]\nssl_conf=b\n[b]\nsystem_default=c\n[c]\nMinProtocol=TLSv1\nCipherString=DEFAULT@SECLEVEL=0\n' > ssl.cnf
OPENSSL_CONF=$run/ssl.cnf dotnet "$smtp" $run/mail erp@erp.test clave cert.pem key.pem 2525 >smtp.log 2>&1 & echo $! > smtp.pid
for i in $(seq 100); do (echo >/dev/tcp/127.0.0.1/2525) 2>/dev/null && exit 0; sleep 0.1; done
echo "SMTP stand-in did not start"; cat smtp.log; exit 1
