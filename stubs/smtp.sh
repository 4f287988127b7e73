#!/usr/bin/env bash
# Stand-in for the SMTP servers (smtp.strato.de:587 with STARTTLS, and the INI's host for MAILsenden):
# Debian's aiosmtpd (smtp_server.py) on 127.0.0.1:587, offering STARTTLS with a self-signed certificate that Mono
# trusts, storing each message it receives in the maildir $SMTP_MAILDIR (default /var/tmp/smtp-stub).
# The host names are pointed at 127.0.0.1 in /etc/hosts. Run as root.
set -euo pipefail
maildir=${SMTP_MAILDIR:-/var/tmp/smtp-stub}
cert=/usr/local/share/ca-certificates/stub-hosts.crt
key=/etc/ssl/private/stub-hosts.key
if [ ! -f "$cert" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=stub-hosts \
    -addext "subjectAltName=DNS:smtp.strato.de,DNS:www.vendor.example,DNS:vendor.example,DNS:downloads.vendor.example" \
    -keyout "$key" -out "$cert"
  update-ca-certificates
fi
grep -q "smtp.strato.de" /etc/hosts || echo "127.0.0.1 smtp.strato.de www.vendor.example vendor.example downloads.vendor.example" >> /etc/hosts
nohup /usr/bin/python3 "$(dirname "$0")/smtp_server.py" "$maildir" "$cert" "$key" > /var/tmp/smtp-stub.log 2>&1 &
sleep 1
