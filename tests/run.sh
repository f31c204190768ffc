#!/usr/bin/env bash
# Builds the plug-in and its tests, starts Debian's pyftpdlib on 127.0.0.1:21 with the tests' own user
# and a fresh MONO_REGISTRY_PATH, runs the tests under mono and stops the server.
set -eu
cd "$(dirname "$0")"
dotnet build -nologo -v q Tests.vbproj
work=$(mktemp -d)
mkdir "$work/ftp" "$work/registry"
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 21 -u tester -P testpass -d "$work/ftp" > "$work/ftp.log" 2>&1 &
server=$!
trap 'kill $server; rm -rf "$work"' EXIT
for i in $(seq 50); do
  (exec 3<>/dev/tcp/127.0.0.1/21) 2>/dev/null && break
  sleep 0.2
done
MONO_REGISTRY_PATH="$work/registry" mono bin/Debug/net48/Tests.exe "$@"
