#!/usr/bin/env bash
# Starts AldaRix under Mono: on the current DISPLAY, or under an Xvfb of its own when none is set.
set -eu
cd "$(dirname "$0")"
out=src/bin/Debug/net48
[ -f "$out/AldaRix.exe" ] || dotnet build -nologo -v q src/AldaRix.vbproj
if [ -z "${DISPLAY:-}" ]; then
    Xvfb :96 -screen 0 1280x1024x24 >/dev/null 2>&1 &
    export DISPLAY=:96
    sleep 1
fi
MONO_IOMAP=all LD_LIBRARY_PATH=$PWD/$out exec mono "$out/AldaRix.exe" "$@"
