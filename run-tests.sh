#!/usr/bin/env bash
# Builds every part and runs all tests under Mono and Xvfb; prints "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build TrayStreamer.slnx -c Debug -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
RUNNER="$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472" -name xunit.console.exe | head -1)"
OUT="$(mktemp)"
# The tests run in a network namespace with only loopback, so the multicast (SSDP) of the cast
# tests stays on this machine (needs root and iproute2).
bash stubs/UpnpRenderer/netns.sh tsnet && TS_NETNS=tsnet || TS_NETNS=
# The station-search tests reach the directories' host names through /etc/hosts on 127.0.0.1.
bash stubs/RadioDirectories/setup.sh
${TS_NETNS:+ip netns exec "$TS_NETNS"} xvfb-run -a mono "$RUNNER" \
  Tests/TrayStreamer.Tests/bin/Debug/net48/TrayStreamer.Tests.dll \
  Tests/ManagedBass.Visuals.Tests/bin/Debug/net48/ManagedBass.Visuals.Tests.dll \
  -parallel none -noshadow 2>&1 | tee "$OUT"
CODE=${PIPESTATUS[0]}
read -r TOTAL BAD SKIP < <(grep -oE "Total: +[0-9]+, Errors: +[0-9]+, Failed: +[0-9]+, Skipped: +[0-9]+" "$OUT" |
  awk -F'[:,] *' '{t+=$2; b+=$4+$6; s+=$8} END {print t+0, b+0, s+0}')
rm -f "$OUT"
PASSED=$((TOTAL - BAD - SKIP))
# A runner that ends without its summary counts as a failure.
[ "$TOTAL" -gt 0 ] || BAD=$((BAD + 1))
echo "$PASSED passed, $BAD failed"
[ "$CODE" -eq 0 ] && [ "$BAD" -eq 0 ]
