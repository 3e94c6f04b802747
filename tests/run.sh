#!/usr/bin/env bash
# Builds the library and runs all the tests: builds the Windows DLL stand-in (stubs/), starts a
# dovecot IMAP server on 127.0.0.1 with a self-signed certificate that this machine is made to
# trust, then runs the tests under Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
mkdir -p stubs/bin
cc -shared -fPIC -o stubs/bin/libkernel32.so stubs/winapi.c
cp stubs/bin/libkernel32.so stubs/bin/libuser32.so
cp stubs/bin/libkernel32.so stubs/bin/libUser32.so
export LD_LIBRARY_PATH="$PWD/stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" MONO_IOMAP=all
export IMAP_DIR="$(mktemp -d)"
chmod 755 "$IMAP_DIR"
openssl req -x509 -newkey rsa:2048 -nodes -keyout "$IMAP_DIR/key.pem" -out "$IMAP_DIR/cert.pem" \
  -days 3650 -subj "/CN=localhost" -addext "subjectAltName=DNS:localhost" 2>/dev/null
cp "$IMAP_DIR/cert.pem" /usr/local/share/ca-certificates/vlistview-tests.crt
update-ca-certificates >/dev/null 2>&1
cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
echo 'alice:{PLAIN}secret' > "$IMAP_DIR/users"
mkdir -p "$IMAP_DIR/mail" "$IMAP_DIR/home"
chown -R dovecot:dovecot "$IMAP_DIR/mail" "$IMAP_DIR/home"
sed "s|@DIR@|$IMAP_DIR|g" tests/dovecot.conf > "$IMAP_DIR/dovecot.conf"
dovecot -c "$IMAP_DIR/dovecot.conf"
trap 'doveadm -c "$IMAP_DIR/dovecot.conf" stop; rm -rf "$IMAP_DIR"' EXIT
xvfb-run -a dotnet test tests
