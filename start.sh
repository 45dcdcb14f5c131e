#!/bin/bash
# Builds when needed and starts mini.exe under Mono, its output folder as the working folder: the
# folder that holds Refresh.dll and the NAME.nsh profiles. The stand-ins in stubs/ keep the
# interface configuration and the device list in that folder too.
set -e
root=$(cd "$(dirname "$0")" && pwd)
. "$root/stubs/env.sh"
dotnet build "$root/001_mini/src/mini.vbproj" -nologo -v q
cd "$root/001_mini/src/bin/Debug/net48"
export NETSH_STATE="$PWD/netsh-state.json" SETUPAPI_DEVICES="$PWD/devices.txt"
exec mono mini.exe
