#!/bin/sh
# Builds both parts, their stand-ins, the dzHWdesktop example and the tests, and runs all tests under Mono.
# Needs a display: xvfb-run -a sh run-tests.sh
set -e
cd "$(dirname "$0")"
make -C stubs/win32
dotnet build dzHWdesktop/example
dotnet build dzHWdesktop/tests
dotnet build Telnorel/tests
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
http_proxy=http://127.0.0.1:8765 PATH="$PWD/stubs/bin:$PATH" MONO_IOMAP=all mono "$runner" dzHWdesktop/tests/bin/Debug/net48/dzHWdesktop.Tests.dll Telnorel/tests/bin/Debug/net48/Telnorel.Tests.dll -noshadow -parallel none
