#!/usr/bin/env bash
# Builds the whole solution, starts the stand-ins of stubs/ in the background, runs every test
# against them, stops the stand-ins and exits with the tests' status.
set -uo pipefail
cd "$(dirname "$0")"
dotnet build Libraries.slnx || exit 1

stubs="$(pwd)/stubs"
pem="$(mktemp -d)/LicenseServer.pem"
dotnet "$stubs/SchemaServer/bin/Debug/net10.0/SchemaServer.dll" > /tmp/SchemaServer.log 2>&1 &
schema=$!
dotnet "$stubs/LicenseServer/bin/Debug/net10.0/LicenseServer.dll" "$pem" > /tmp/LicenseServer.log 2>&1 &
licence=$!
trap 'kill $schema $licence' EXIT

# The schema server answers on its port; the licence server writes its certificate once it listens.
for _ in $(seq 60); do
  (exec 3<>/dev/tcp/127.0.0.1/8099) 2>/dev/null && [ -s "$pem" ] && break
  sleep 1
done

http_proxy=http://127.0.0.1:8099 SSL_CERT_FILE="$pem" dotnet test Libraries.slnx --no-build
