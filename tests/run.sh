#!/usr/bin/env bash
# Builds what the tests need (the pty shim; dotnet builds the program and the unit stand-in) and
# runs the tests under Xvfb, with the shim preloaded so Mono's SerialPort opens the socat lines.
set -euo pipefail
cd "$(dirname "$0")/.."
# The socat lines and unit stand-ins the tests start carry "gps-tests-" in their arguments.
trap 'pkill -f "gps-tests-" || true' EXIT
gcc -shared -fPIC -o stubs/ptyshim.so stubs/ptyshim.c -ldl
LD_PRELOAD="$PWD/stubs/ptyshim.so" MONO_IOMAP=all xvfb-run -a -s "-screen 0 1024x768x24" \
    dotnet test tests/GPSDataUpdaterVBN2.Tests "$@"
