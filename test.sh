#!/usr/bin/env bash
# Installs what is missing from Debian's packages, builds everything, then runs every test
# project inside stubs/netns.sh (loopback only) under a virtual display.
set -euo pipefail
cd "$(dirname "$0")"
packages="mono-devel libmono-system-windows-forms4.0-cil xvfb xauth iproute2 socat gcc libc6-dev mosquitto mosquitto-clients openssl curl"
missing=""
for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1 MONO_IOMAP=all
mkdir -p stubs/ptyioctl/bin stubs/win32/bin
gcc -shared -fPIC -o stubs/ptyioctl/bin/libptyioctl.so stubs/ptyioctl/ptyioctl.c -ldl
gcc -shared -fPIC -o stubs/win32/bin/libkernel32.so stubs/win32/kernel32.c
gcc -shared -fPIC -o stubs/win32/bin/libuser32.so stubs/win32/user32.c
dotnet build HomeAutomation.slnx -nologo -v:q
export LD_PRELOAD="$PWD/stubs/ptyioctl/bin/libptyioctl.so"
log=$(mktemp)
status=0
stubs/netns.sh xvfb-run -a sh -c 's=0; for t in */tests/*.*proj; do dotnet test "$t" --no-build -nologo || s=1; done; exit $s' 2>&1 | tee "$log" || status=1
# One plain closing line for the whole run.
awk '/Failed: +[0-9]+, Passed: +[0-9]+/ { gsub(",", ""); f += $4; p += $6 } END { print "Total: " p " passed, " f " failed" }' "$log"
rm -f "$log"
exit $status
