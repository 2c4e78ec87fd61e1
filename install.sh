#!/usr/bin/env bash
# Installs what the build and the tests need on a clean Debian 12 machine (as root). Safe to run twice.
set -euo pipefail
need=""
for p in mono-complete xvfb xauth postgresql-15 iproute2 util-linux dnsmasq-base openssl ca-certificates-mono; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
command -v dotnet >/dev/null || { echo "the .NET SDK is needed (dotnet on PATH)"; exit 1; }
