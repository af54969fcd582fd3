#!/bin/sh
# Starts the update-server stand-in (server.py) on https://127.0.0.1:8443 in the foreground; stop it
# with Ctrl-C or by killing its process. $1 is its data dir (default out/updateserver). Each start makes
# a new self-signed certificate for localhost (its own subject, so no other localhost certificate
# shadows it) and has Mono trust it for this user: the stand-in's earlier certificates leave the user's
# Mono stores (~/.config/.mono), and cert-sync --user adds the new one. Clients must run as the same
# user and ask for https://localhost:8443 (Mono checks host names, not IP addresses).
set -e
here=$(cd "$(dirname "$0")" && pwd)
data=${1:-$here/../../out/updateserver}
mkdir -p "$data"
openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj "/O=update-server stand-in $$/CN=localhost" \
  -addext "subjectAltName=DNS:localhost,IP:127.0.0.1" \
  -keyout "$data/server.key" -out "$data/server.crt" 2>/dev/null
grep -l "update-server stand-in" ~/.config/.mono/new-certs/Trust/* ~/.config/.mono/certs/Trust/* 2>/dev/null | xargs -r rm -f
cert-sync --user "$data/server.crt" >/dev/null
exec python3 "$here/server.py" "$data"
