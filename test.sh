#!/usr/bin/env bash
# Builds both programs, the stand-ins and the tests, then runs all the tests. Needs a display (DISPLAY)
# and, for the sensor stand-in on /dev/ttyUSB9, root.
set -eu
cd "$(dirname "$0")"
for p in src/App.vbproj src/calibration/calibration.csproj tests/VbTests/VbTests.vbproj tests/CalibrationTests/CalibrationTests.csproj; do
  dotnet build -nologo -v q "$p"
done
set +e
if [ -L /dev/ttyUSB9 ]; then rm /dev/ttyUSB9; fi
stubs/sensor.sh /dev/ttyUSB9 24.6 48.2 20.4 &
sensor=$!
for i in $(seq 300); do [ -e /dev/ttyUSB9 ] && break; sleep 0.2; done
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
export MONO_IOMAP=all
timeout 900 mono "$runner" tests/VbTests/bin/Debug/net48/VbTests.dll -parallel none
status=$?
LD_PRELOAD=$PWD/stubs/bin/ptyfix.so timeout 900 mono "$runner" tests/CalibrationTests/bin/Debug/net48/CalibrationTests.dll -parallel none || status=1
kill $sensor
exit $status
