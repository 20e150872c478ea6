#!/usr/bin/env bash
# Stand-in for the fiscal printer on its COM port (a device): builds the pty preload library
# (stubs/ptyshim.so, see shared/running.md), then, when given a port path, runs the printer stand-in
# behind a pseudo-terminal linked at that path until it is killed.
# Usage: stubs/fiscal-printer.sh [PORT [PAPER]]   e.g. stubs/fiscal-printer.sh /dev/ttyS9 /tmp/paper.txt
set -e
here=$(cd "$(dirname "$0")" && pwd)
[ "$here/ptyshim.so" -nt "$here/ptyshim.c" ] || gcc -shared -fPIC -o "$here/ptyshim.so" "$here/ptyshim.c" -ldl
[ $# -gt 0 ] || exit 0
exe=$here/FiscalPrinterStandIn/bin/Debug/net48/FiscalPrinterStandIn.exe
[ -f "$exe" ] || dotnet build -v q "$here/FiscalPrinterStandIn" >&2
exec socat PTY,link="$1",raw,echo=0 EXEC:"mono $exe ${2:-}"
