#!/usr/bin/env bash
# Builds the solution, then runs every test under Xvfb inside a private network namespace
# (loopback only), so the VitalsBridge broadcasts never leave this machine. The test projects run one
# after another (-m:1): their stand-in devices share UDP port 14996. The X server never resets
# (-noreset): a reset, when the last client leaves, refuses a test host that connects meanwhile.
set -e
cd "$(dirname "$0")"
dotnet build VitalsBridge.sln
exec unshare -n bash -c 'ip link set lo up && xvfb-run -a -s -noreset dotnet test VitalsBridge.sln --no-build -m:1'
