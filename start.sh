#!/bin/sh
# Builds the program and starts it in its folder, with the stand-ins of stubs/ (see README.md).
# Needs a display: xvfb-run -a sh start.sh
set -e
root="$(cd "$(dirname "$0")" && pwd)"
dotnet build "$root/002_Telnorel/src"
cd "$root/002_Telnorel/src/bin/Debug/net48"
export MONO_IOMAP=all PATH="$root/stubs/bin:$PATH"
exec mono Telnorel.exe
