#!/bin/bash
# Starts the tests' SMTP server on 127.0.0.1:2525 unless it is running. Its certificate, for
# localhost, is made once and trusted by the system and by Mono. Mail lands in .run/mail.
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
DIR=$ROOT/.run/mail
mkdir -p "$DIR/in"
SUDO=""; [ "$(id -u)" = 0 ] || SUDO=sudo
if [ ! -f "$DIR/cert.pem" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -keyout "$DIR/key.pem" -out "$DIR/cert.pem" -days 3650 \
    -subj /CN=localhost -addext subjectAltName=DNS:localhost 2>/dev/null
fi
if ! cmp -s "$DIR/cert.pem" /usr/local/share/ca-certificates/dll-setting-smtp.crt; then
  $SUDO cp "$DIR/cert.pem" /usr/local/share/ca-certificates/dll-setting-smtp.crt
  $SUDO update-ca-certificates >/dev/null
  $SUDO cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
fi
if ! (exec 3<>/dev/tcp/127.0.0.1/2525) 2>/dev/null; then
  setsid /usr/bin/python3 "$ROOT/scripts/smtpd.py" "$DIR/in" 2525 "$DIR/cert.pem" "$DIR/key.pem" >"$DIR/smtpd.log" 2>&1 < /dev/null &
  for _ in $(seq 40); do (exec 3<>/dev/tcp/127.0.0.1/2525) 2>/dev/null && break; sleep 0.25; done
fi
