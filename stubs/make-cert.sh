#!/bin/bash
# Makes the self-signed certificate for localhost with which Mono's HttpListener serves the
# Exchange stand-in over HTTPS on port 443.
set -e
dir="${XDG_CONFIG_HOME:-$HOME/.config}/.mono/httplistener"
mkdir -p "$dir"
cd "$(mktemp -d)"
openssl req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -days 30 -subj /CN=localhost 2>/dev/null
openssl x509 -in c.pem -outform DER -out "$dir/443.cer"
openssl rsa -in k.pem -outform PVK -pvk-none -out "$dir/443.pvk" 2>/dev/null
