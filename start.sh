#!/usr/bin/env bash
# Builds if needed, starts the controller stand-in on /dev/ttyUSB9 and runs the program on the current
# DISPLAY; the stand-in stops when the program ends. Run `bash test.sh` once first to install Mono.
set -euo pipefail
cd "$(dirname "$0")"

program=src/bin/Debug/net48/Velociraptor2015.exe
standin=stubs/Controller/bin/Debug/net48/ControllerStandIn.exe
if [ ! -f $program ] || [ ! -f $standin ] || [ ! -f stubs/bin/ptyioctl.so ]; then
    mkdir -p stubs/bin
    gcc -shared -fPIC -o stubs/bin/ptyioctl.so stubs/ptyioctl.c -ldl
    dotnet build -nologo -v q src/Velociraptor2015.vbproj
    dotnet build -nologo -v q stubs/Controller/ControllerStandIn.vbproj
fi

socat pty,raw,echo=0,link=/dev/ttyUSB9 EXEC:"mono $standin" &
trap 'kill $! 2>/dev/null' EXIT
sleep 1
LD_PRELOAD="$PWD/stubs/bin/ptyioctl.so" mono $program
