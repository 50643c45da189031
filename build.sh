#!/usr/bin/env bash
# Builds the wizard, the tests, the device stand-in they use and the other stand-ins in stubs/;
# "bash build.sh test" then runs the tests under Xvfb, against the device stand-in.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/Tests.vbproj -nologo
dotnet build stubs/Updater/Updater.vbproj -nologo
gcc -shared -fPIC -O2 -Wall -o src/bin/Debug/net48/libFTD2XX.so stubs/FTD2XX/ftd2xx.c -lpthread
if [ "${1:-}" = test ]; then
  LD_LIBRARY_PATH="$PWD/src/bin/Debug/net48" timeout 900 xvfb-run -a mono \
    "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/Tests.dll -noshadow
fi
