#!/bin/sh
# Starts the update-server stand-in (server.py) on https://127.0.0.1:8443 in the foreground; stop it
# with Ctrl-C or by killing its process. $1 is its data dir (default out/updateserver). Each start makes
# a new self-signed certificate for localhost and 127.0.0.1 and has Mono trust it: cert-sync sets Mono's
# machine stores (run as root) to the system's CA list plus this certificate. Its subject is new each
# time: cert-sync files certificates by subject, and would drop a new one that has the old one's.
set -e
here=$(cd "$(dirname "$0")" && pwd)
data=${1:-$here/../../out/updateserver}
mkdir -p "$data"
openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj "/CN=localhost/O=update-server stand-in $(date +%s%N)" \
  -addext "subjectAltName=DNS:localhost,IP:127.0.0.1" \
  -keyout "$data/server.key" -out "$data/server.crt" 2>/dev/null
cat /etc/ssl/certs/ca-certificates.crt "$data/server.crt" > "$data/trusted.crt"
cert-sync "$data/trusted.crt" >/dev/null
exec python3 "$here/server.py" "$data"
