#!/usr/bin/env bash
# Installs what AldaRix needs (Debian's Mono, Xvfb, xdg-utils, the C compiler and X11 headers for the stand-in),
# builds the program, the stand-in and the tests, and runs the tests under Mono on an Xvfb display.
set -euo pipefail
cd "$(dirname "$0")"
need=""
for p in mono-complete xvfb xdotool imagemagick xdg-utils gcc make libx11-dev; do
    dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need
fi
dotnet build -nologo -v q tests/AldaRix.Tests.vbproj
out=tests/bin/Debug/net48
Xvfb :${TEST_DISPLAY:-97} -screen 0 1280x1024x24 >/dev/null 2>&1 &
xvfb=$!
trap 'kill $xvfb 2>/dev/null' EXIT
sleep 1
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
export HOME=$(mktemp -d)
# No AppDomain of its own: unloading one waits for the program's threads that sit in the stand-in's waits.
DISPLAY=:${TEST_DISPLAY:-97} MONO_IOMAP=all LD_LIBRARY_PATH=$PWD/src/bin/Debug/net48 \
    mono "$runner" "$out/AldaRix.Tests.dll" -noshadow -parallel none -noappdomain
