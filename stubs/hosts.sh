#!/usr/bin/env bash
# Setting for the stand-in servers (SMTP and the vendor's web server): a self-signed certificate for their host
# names, made once and installed with update-ca-certificates (ca-certificates-mono makes Mono trust it), and the
# /etc/hosts line that points the host names at 127.0.0.1. Run as root.
set -euo pipefail
cert=/usr/local/share/ca-certificates/stub-hosts.crt
key=/etc/ssl/private/stub-hosts.key
if [ ! -f "$cert" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=stub-hosts \
    -addext "subjectAltName=DNS:smtp.strato.de,DNS:www.vendor.example,DNS:vendor.example,DNS:downloads.vendor.example" \
    -keyout "$key" -out "$cert"
  update-ca-certificates
fi
grep -q "smtp.strato.de" /etc/hosts || echo "127.0.0.1 smtp.strato.de www.vendor.example vendor.example downloads.vendor.example" >> /etc/hosts
