#!/usr/bin/env bash
# Stand-in for the site's servers (see README): runs a program under Mono with the stand-in as its
# proxy (http_proxy), then stops the stand-in.
# Usage: with-stub.sh 'COMMAND;COMMAND…' PROGRAM.exe [ARGS…]
# Each console command of the stand-in is sent 3 seconds after the one before.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${STUB_PORT:-8080}
"$here/make-cert.sh"
finished=$(mktemp -u)
commands=$1
shift
{
  sleep 2
  IFS=';' read -ra list <<< "$commands"
  for command in "${list[@]}"; do sleep 3; echo "$command"; done
  while [ ! -e "$finished" ]; do sleep 0.2; done
} | mono "$here/bin/Debug/net48/NicoVideoStub.exe" "$port" &
for try in $(seq 100); do
  (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break
  sleep 0.2
done
status=0
http_proxy="http://127.0.0.1:$port" mono "$@" || status=$?
touch "$finished"
wait
rm -f "$finished"
exit "$status"
