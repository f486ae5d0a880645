#!/usr/bin/env bash
# Starts the GPS unit stand-in on one end of a socat pseudo-terminal pair, and the program, with the
# pty shim preloaded, against the other end (listed in the program as $GPS_PORT, default /dev/ttyUSB0).
# Arguments go to the unit stand-in (e.g. --id GPS0001234 --flavour new ...); what it holds is
# written to $UNIT_OUT (default: a temporary folder, printed at the start).
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
port=${GPS_PORT:-/dev/ttyUSB0}
tmp=$(mktemp -d)
out=${UNIT_OUT:-$tmp/unit}
gcc -shared -fPIC -o "$root/stubs/ptyshim.so" "$root/stubs/ptyshim.c" -ldl
dotnet build "$root/src/GPSDataUpdaterVBN2.vbproj" -v q -nologo >/dev/null
dotnet build "$root/stubs/GpsUnitStandIn/GpsUnitStandIn.vbproj" -v q -nologo >/dev/null
socat pty,raw,echo=0,link="$port" pty,raw,echo=0,link="$tmp/unit-tty" &
pids=$!
trap 'kill $pids 2>/dev/null' EXIT
while [ ! -e "$tmp/unit-tty" ]; do sleep 0.1; done
echo "unit stand-in on $port, holding its data in $out"
mono "$root/stubs/GpsUnitStandIn/bin/Debug/net48/GpsUnitStandIn.exe" unit --port "$tmp/unit-tty" --out "$out" "$@" &
pids="$pids $!"
LD_PRELOAD="$root/stubs/ptyshim.so" MONO_IOMAP=all mono "$root/src/bin/Debug/net48/GPSDataUpdaterVBN2.exe"
