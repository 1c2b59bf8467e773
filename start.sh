#!/bin/sh
# Builds the program and starts it in its folder, with the stand-ins of stubs/ (see README.md).
# Needs a display: xvfb-run -a sh start.sh
# With a positions file, the GPS receiver stand-in feeds the port COM<port> (7 unless given):
#   sh start.sh positions.txt [port]
# With WEATHER_PAGES set to a folder, the weather server stand-in serves its pages as the weather site.
set -e
root="$(cd "$(dirname "$0")" && pwd)"
dotnet build "$root/Telnorel/src"
[ -n "$1" ] && positions="$(realpath "$1")"
cd "$root/Telnorel/src/bin/Debug/net48"
[ -n "$1" ] && python3 "$root/stubs/gps-receiver.py" . "${2:-7}" "$positions" &
if [ -n "$WEATHER_PAGES" ]; then
  python3 "$root/stubs/weather-server.py" 8765 "$WEATHER_PAGES" &
  export http_proxy=http://127.0.0.1:8765
fi
export MONO_IOMAP=all PATH="$root/stubs/bin:$PATH"
exec mono Telnorel.exe
