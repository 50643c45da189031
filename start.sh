#!/usr/bin/env bash
# Starts the O400 device stand-in, then the wizard with the FTDI driver stand-in beside it; a
# package path given is passed on to the wizard. O400_DEVICE_PORT (4400) is the stand-ins' port.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
export O400_DEVICE_PORT=${O400_DEVICE_PORT:-4400}
mono "$here/stubs/O400Device/bin/Debug/net48/O400Device.exe" &
device=$!
trap 'kill $device' EXIT
sleep 1
LD_LIBRARY_PATH="$here/src/bin/Debug/net48${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" mono "$here/src/bin/Debug/net48/App.exe" "$@"
