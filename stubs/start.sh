#!/usr/bin/env bash
# Starts ClaudeGuard under Mono with its stand-ins: the IP service stand-in on loopback (reached through http_proxy)
# and the Windows programs of stubs/windows first on PATH. Stops the IP stand-in when the program ends.
# Run it under a desktop or with xvfb-run -a, after the README's build. IPAPI_PORT sets the port (8765).
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=${IPAPI_PORT:-8765}
mono "$here/IpApiStub/bin/Debug/net48/IpApiStub.exe" "$port" "$here/IpApiStub/address.txt" "$here/IpApiStub/countries.txt" &
ipapi=$!
trap 'kill $ipapi 2>/dev/null' EXIT
for _ in $(seq 50); do (: <"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.1; done
http_proxy=http://127.0.0.1:$port PATH="$here/windows:$PATH" mono "$here/../src/bin/Debug/net48/ClaudeGuardWinForms.exe"
