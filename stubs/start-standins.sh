#!/bin/bash
# Starts the stand-ins in the background: SQL Server (stubs/sqlserver.py, data in .run/cubead.db)
# and the mail server (stubs/smtpserver.py, messages in .run/mail). The first start makes a
# self-signed certificate for localhost (its own subject and file, so that one made by another
# checkout does not stand in its way) and has the machine, and so Mono, trust it.
cd "$(dirname "$0")/.." || exit 1
mkdir -p .run stubs/tls
if [ ! -f stubs/tls/localhost.crt ]; then
    stamp=$(date +%s%N)
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/O=Emailing stand-in $stamp/CN=localhost" \
        -addext subjectAltName=DNS:localhost,IP:127.0.0.1 \
        -keyout stubs/tls/localhost.key -out stubs/tls/localhost.crt 2>/dev/null || exit 1
    cp stubs/tls/localhost.crt /usr/local/share/ca-certificates/emailing-localhost-$stamp.crt
    update-ca-certificates >/dev/null 2>&1 && cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null || exit 1
fi
listening() { (echo > /dev/tcp/127.0.0.1/$1) 2>/dev/null; }
listening 1433 || nohup python3 stubs/sqlserver.py .run/cubead.db > .run/sqlserver.log 2>&1 &
listening 587 || nohup /usr/bin/python3 stubs/smtpserver.py .run/mail stubs/tls > .run/smtp.log 2>&1 &
for i in $(seq 50); do
    listening 1433 && listening 25 && listening 587 && exit 0
    sleep 0.2
done
echo "the stand-ins did not start; see .run/*.log" >&2
exit 1
