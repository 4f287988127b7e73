#!/usr/bin/env bash
# Stand-in for the SMTP servers (smtp.strato.de:587 with STARTTLS, and the INI's host for MAILsenden):
# Debian's aiosmtpd (smtp_server.py) on 127.0.0.1:587, offering STARTTLS with a self-signed certificate that Mono
# trusts, storing each message it receives in the maildir $SMTP_MAILDIR (default /var/tmp/smtp-stub).
# Certificate and host names: hosts.sh. Run as root.
set -euo pipefail
maildir=${SMTP_MAILDIR:-/var/tmp/smtp-stub}
bash "$(dirname "$0")/hosts.sh"
cert=/usr/local/share/ca-certificates/stub-hosts.crt
key=/etc/ssl/private/stub-hosts.key
nohup /usr/bin/python3 "$(dirname "$0")/smtp_server.py" "$maildir" "$cert" "$key" > /var/tmp/smtp-stub.log 2>&1 &
sleep 1
