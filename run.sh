#!/usr/bin/env bash
# Builds the program and the stand-ins of stubs/, brings up a virtual serial line (a socat pty pair) with the
# stand-in GNSS device at Modbus address 1 on its far end, then
#   bash run.sh        starts the program: give its window the port path printed here
#   bash run.sh test   runs the tests
# and ends what it started when the program or the tests end.
set -eu
cd "$(dirname "$0")"
work=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$work"' EXIT

# line NAME: a pty pair; the program's end is $work/NAME, the other end $work/NAME.peer
line() {
    socat pty,raw,echo=0,link="$work/$1" pty,raw,echo=0,link="$work/$1.peer" &
    until [ -e "$work/$1" ] && [ -e "$work/$1.peer" ]; do sleep 0.1; done
}

# device: the stand-in GNSS device with the shipped register file, on the far end of the line gnss
device() {
    line gnss
    mono stubs/bin/Debug/net48/GnssDevice.exe 1 "$work/gnss.peer" stubs/registers.txt &
}

# on the user's display, or under xvfb-run where there is none
display() {
    if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a "$@"; fi
}

dotnet build -nologo -v q stubs
gcc -shared -fPIC -o "$work/ptyshim.so" stubs/ptyshim.c -ldl
export LD_PRELOAD="$work/ptyshim.so"
device
if [ "${1:-}" = test ]; then
    dotnet build -nologo -v q tests
    line loop
    export DEVICE_PORT="$work/gnss" LOOP_PORT="$work/loop" LOOP_PEER="$work/loop.peer"
    display mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
        tests/bin/Debug/net48/WindowsApplication1.Tests.dll -verbose
else
    dotnet build -nologo -v q src
    echo "Serial port for the window: $work/gnss (Modbus address 1)"
    display mono src/bin/Debug/net48/WindowsApplication1.exe
fi
