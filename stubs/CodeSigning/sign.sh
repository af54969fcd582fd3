#!/bin/sh
# Test code signing for a try or a test, in place of the publisher's certificate: signs each file
# given with Authenticode (mono-devel's signcode), by a self-signed test certificate made once with
# makecert in $SIGNING_DIR (default ~/.obvotix-test-signing). The update service trusts a program
# signed by the same certificate as its own BelviZo.exe.
set -e
dir=${SIGNING_DIR:-$HOME/.obvotix-test-signing}
mkdir -p "$dir"
if [ ! -f "$dir/test.spc" ]; then
  makecert -r -n "CN=GAL Test Signing" -sv "$dir/test.pvk" "$dir/test.cer" >/dev/null
  cert2spc "$dir/test.cer" "$dir/test.spc" >/dev/null
fi
for f in "$@"; do
  signcode -spc "$dir/test.spc" -v "$dir/test.pvk" "$f" >/dev/null
  rm -f "$f.bak"
done
