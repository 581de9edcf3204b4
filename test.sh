#!/usr/bin/env bash
# Builds every project of Evletra.sln and runs every test under Mono, against the stand-in of
# stubs/. Installs Debian's Mono packages first where they are missing.
set -euo pipefail
cd "$(dirname "$0")"
if ! dpkg -s mono-devel ca-certificates-mono >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-devel ca-certificates-mono >/dev/null
fi
stubs/NicoVideoStub/make-cert.sh
dotnet build Evletra.sln -nologo -v quiet
status=0
dotnet test Evletra.sln --no-build -nologo 2>&1 | tee /tmp/evletra-test.log || status=$?
# One closing line for all three test assemblies.
grep -E '^(Passed|Failed)!' /tmp/evletra-test.log |
  sed -E 's/.*Failed: *([0-9]+), Passed: *([0-9]+).*/\2 \1/' |
  awk '{ p += $1; f += $2 } END { printf "%d passed, %d failed\n", p, f }'
exit "$status"
