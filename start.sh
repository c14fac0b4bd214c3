#!/usr/bin/env bash
# ./start.sh simman3g | netconfig
# Builds if needed, then, inside a private network namespace with only loopback up, starts the
# VitalsBridge stand-in (stubs/VitalsBridgeSim) and the program from its output folder with mono,
# on $DISPLAY when set, else under xvfb-run. The stand-in ends when the program ends.
set -e
cd "$(dirname "$0")"
case "$1" in
  simman3g) proj=004_SimMan3GVitalsBridge/src/SimMan3GVitalsBridge.csproj; exe=SimMan3GVitalsBridge.exe ;;
  netconfig) proj=001_SimMan3GVitalsBridge/src/VitalsBridgeNetworkConfig/VitalsBridgeNetworkConfig.csproj; exe=VitalsBridgeNetworkConfig.exe ;;
  *) echo "usage: ./start.sh simman3g|netconfig" >&2; exit 2 ;;
esac
dotnet build -v q stubs/VitalsBridgeSim/VitalsBridgeSim.csproj
dotnet build -v q "$proj"
export SIM="$PWD/stubs/VitalsBridgeSim/bin/Debug/net48/VitalsBridgeSim.exe" EXE="$exe"
cd "$(dirname "$proj")/bin/Debug/net48"
exec unshare -n bash -c '
  ip link set lo up
  mono "$SIM" & sim=$!
  trap "kill $sim 2>/dev/null" EXIT
  sleep 1
  if [ -n "$DISPLAY" ]; then mono "$EXE"; else xvfb-run -a -s -noreset mono "$EXE"; fi'
