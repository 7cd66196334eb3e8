#!/usr/bin/env bash
# Stand-in for the company's code signing (Authenticode): signs <file> in place with Mono's makecert, cert2spc and
# signcode and a test certificate, made once under stubs/wintrust/obj, whose subject names the company (or [subject]).
# A file that is no PE image (a ".cab" that is a ZIP archive) is first put behind a small PE: `zip -A` moves the ZIP's
# offsets behind it and a ZIP comment pads it to 8 bytes (the length Authenticode hashes up to), so that Debian's
# unzip still unpacks it with exit code 0, and the wintrust stand-in and X509Certificate.CreateFromSignedFile find
# the signature that signcode appends.
# Usage: sign.sh <file> [subject, e.g. "CN=Other Corp"]
set -e
dir=$(cd "$(dirname "$0")" && pwd)/obj
subject=${2:-"CN=Velvito-Packard Code Signing (test), O=Velvito-Packard"}
key="$dir/cert-$(printf %s "$subject" | md5sum | cut -c1-8)"
mkdir -p "$dir"
(
  flock 9
  if [ ! -f "$key.spc" ]; then
    makecert -r -n "$subject" -sv "$key.pvk" -eku 1.3.6.1.5.5.7.3.3 "$key.cer" > /dev/null
    cert2spc "$key.cer" "$key.spc" > /dev/null
  fi
  if [ "$(head -c 2 "$1")" != MZ ]; then
    if [ ! -f "$dir/cab-stub.dll" ]; then
      echo 'class CabStub {}' > "$dir/cab-stub.cs"
      mcs -target:library -out:"$dir/cab-stub.dll" "$dir/cab-stub.cs" > /dev/null
    fi
    cat "$dir/cab-stub.dll" "$1" > "$1.signing"
    zip -qA "$1.signing"
    pad=$(( (8 - $(stat -c %s "$1.signing") % 8) % 8 ))
    if [ $pad != 0 ]; then printf "%${pad}s" "" | zip -qz "$1.signing"; fi
    mv "$1.signing" "$1"
  fi
  signcode -spc "$key.spc" -v "$key.pvk" "$1" | grep -q Success
  rm -f "$1.bak"
) 9> "$dir/sign.lock"
