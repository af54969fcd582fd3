#!/bin/sh
# Test code signing for a try or a test, in place of the publisher's certificate: signs each file
# given with Authenticode (mono-devel's signcode), by a self-signed test certificate made once with
# makecert in $SIGNING_DIR (default ~/.obvotix-test-signing), which it makes a trusted root for the
# user who runs it (Mono's certmgr, store Trust): run it as the user who runs the service. The update
# service trusts a program whose signature holds in full and whose signer is that of its own BelviZo.exe.
set -e
dir=${SIGNING_DIR:-$HOME/.obvotix-test-signing}
mkdir -p "$dir"
if [ ! -f "$dir/test.spc" ]; then
  makecert -r -n "CN=GAL Test Signing" -sv "$dir/test.pvk" "$dir/test.cer" >/dev/null
  cert2spc "$dir/test.cer" "$dir/test.spc" >/dev/null
fi
certmgr -add -c Trust "$dir/test.cer" >/dev/null
for f in "$@"; do
  signcode -spc "$dir/test.spc" -v "$dir/test.pvk" "$f" >/dev/null
  rm -f "$f.bak"
done
