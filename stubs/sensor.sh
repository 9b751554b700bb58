#!/usr/bin/env bash
# Starts the sensor module stand-in (sensor/) on a pseudo-terminal linked as a serial port, so that it
# shows in the tool's port list, and builds ptyfix.so, which the tool needs in LD_PRELOAD to open it.
# Usage: stubs/sensor.sh [port, default /dev/ttyUSB9] [temperature humidity oxygen, default 25 50 20]
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=${1:-/dev/ttyUSB9}
shift || true
mkdir -p "$here/bin"
gcc -shared -fPIC -o "$here/bin/ptyfix.so" "$here/ptyfix.c" -ldl
dotnet build -nologo -v q "$here/sensor/sensor.csproj" >/dev/null
exec socat pty,raw,echo=0,link="$port" EXEC:"mono $here/sensor/bin/Debug/net48/sensor.exe $*"
