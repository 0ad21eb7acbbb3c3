#!/bin/sh
# PMU stand-in start script: not part of the program. It makes a virtual serial port pair with
# socat (/dev/ttyUSB0 for the program, stubs/bin/pmu-device for the stand-in), starts the PMU
# stand-in on its end, runs the command it is given, and stops what it started afterwards.
# Mono's SerialPort.Open fails on a pseudo-terminal, so ptyfix.so is preloaded for the stand-in
# and the command.
# Usage: stubs/pmu.sh <command> [arguments]   (PMU_IMAGE names the file for firmware images)
set -e
here=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$here/bin"
gcc -shared -fPIC -o "$here/bin/ptyfix.so" "$here/ptyfix.c" -ldl
dotnet build "$here/PmuStandIn" -o "$here/bin/PmuStandIn" -v q -nologo >/dev/null
export PMU_IMAGE="${PMU_IMAGE:-$here/bin/pmu-image.bin}"

rm -f "$here/bin/pmu-device"
socat pty,raw,echo=0,link=/dev/ttyUSB0 pty,raw,echo=0,link="$here/bin/pmu-device" &
socat_pid=$!
while [ ! -e "$here/bin/pmu-device" ]; do sleep 0.1; done
export LD_PRELOAD="$here/bin/ptyfix.so"
mono "$here/bin/PmuStandIn/PmuStandIn.exe" "$here/bin/pmu-device" "$PMU_IMAGE" &
pmu_pid=$!
trap 'kill $pmu_pid $socat_pid 2>/dev/null' EXIT
trap 'exit 143' INT TERM
sleep 1
"$@"
