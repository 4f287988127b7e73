#!/usr/bin/env bash
# Stand-in for the vendor's web server (www.vendor.example, vendor.example, downloads.vendor.example; http and
# https): Debian's nginx on 127.0.0.1:80 and :443 serving the folder $WEB_ROOT (default /var/tmp/web-stub), which a
# run or test fills. Licence files SN*.accdb are always refused (403), whatever the folder holds. Each request is
# logged as "<scheme>://<host><path> <status>" in /var/tmp/web-stub-access.log. Certificate and host names: hosts.sh.
# Run as root; a second start replaces the first.
set -euo pipefail
root=${WEB_ROOT:-/var/tmp/web-stub}
bash "$(dirname "$0")/hosts.sh"
mkdir -p "$root"
cat > /var/tmp/web-stub.conf <<CONF
worker_processes 1;
pid /var/tmp/web-stub.pid;
error_log /var/tmp/web-stub.log;
events {}
http {
  log_format stub '\$scheme://\$host\$request_uri \$status';
  access_log /var/tmp/web-stub-access.log stub;
  server {
    listen 127.0.0.1:80;
    listen 127.0.0.1:443 ssl;
    server_name www.vendor.example vendor.example downloads.vendor.example;
    ssl_certificate /usr/local/share/ca-certificates/stub-hosts.crt;
    ssl_certificate_key /etc/ssl/private/stub-hosts.key;
    ssl_protocols TLSv1 TLSv1.1 TLSv1.2 TLSv1.3;
    ssl_ciphers DEFAULT:@SECLEVEL=0;
    root $root;
    location ~* /SN[^/]*\.accdb\$ { return 403; }
  }
}
CONF
if [ -f /run/nginx.pid ]; then /usr/sbin/nginx -s quit || true; fi  # Debian's own site, if its install started it
if [ -f /var/tmp/web-stub.pid ]; then kill "$(cat /var/tmp/web-stub.pid)" 2>/dev/null || true; sleep 1; fi
/usr/sbin/nginx -c /var/tmp/web-stub.conf
