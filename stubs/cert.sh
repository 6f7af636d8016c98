#!/bin/bash
# Makes a self-signed certificate for localhost, binds it to the stand-in server's port and trusts it. Once a port: later runs keep it.
set -e
PORT=${1:-8443}
[ -f ~/.config/.mono/httplistener/"$PORT".cer ] && exit 0
cd "$(mktemp -d)"
makecert -r -n "CN=localhost" -eku 1.3.6.1.5.5.7.3.1 -sv localhost.pvk localhost.cer >/dev/null
httpcfg -add -port "$PORT" -cert localhost.cer -pvk localhost.pvk
openssl x509 -inform der -in localhost.cer -out localhost.pem
cert-sync --user localhost.pem >/dev/null
