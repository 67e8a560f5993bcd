#!/usr/bin/env bash
# Installs what is missing, builds the program, the stand-ins and the tests, and runs the NUnit tests
# under Mono and Xvfb with saved settings kept in a temporary HOME.
set -euo pipefail
cd "$(dirname "$0")"

need=()
[ -e /usr/lib/mono/4.5/System.Windows.Forms.dll ] || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb xauth)
command -v socat >/dev/null || need+=(socat)
command -v gcc >/dev/null || need+=(gcc libc6-dev)
if [ ${#need[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

mkdir -p stubs/bin
gcc -shared -fPIC -o stubs/bin/ptyioctl.so stubs/ptyioctl.c -ldl
dotnet build -nologo -v q tests/Velociraptor2015.Tests.vbproj

packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
console="${packages%/}/nunit.consolerunner/3.16.3/tools/nunit3-console.exe"
log=$(mktemp)
status=0
HOME=$(mktemp -d) LD_PRELOAD="$PWD/stubs/bin/ptyioctl.so" timeout 1500 xvfb-run -a -s "-screen 0 1024x768x24" \
    mono "$console" tests/bin/Debug/net48/Velociraptor2015.Tests.dll --noresult 2>&1 | tee "$log" || status=$?
sed -n 's/.*Test Count: [0-9]*, Passed: \([0-9]*\), Failed: \([0-9]*\).*/\1 passed, \2 failed/p' "$log"
exit $status
