#!/bin/bash
# Builds when needed and starts mini.exe under Mono, its output folder as the working folder: the
# folder that holds Refresh.dll and the NAME.nsh profiles.
set -e
root=$(cd "$(dirname "$0")" && pwd)
dotnet build "$root/001_mini/src/mini.vbproj" -nologo -v q
cd "$root/001_mini/src/bin/Debug/net48"
exec mono mini.exe
