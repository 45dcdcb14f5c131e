#!/bin/bash
# Installs what is missing, builds both parts and runs the tests, under Xvfb where there is no
# display. Fails when a test fails.
set -e
root=$(cd "$(dirname "$0")" && pwd)
need=
command -v mono >/dev/null || need+=" mono-complete"
command -v xvfb-run >/dev/null || need+=" xvfb"
[ -n "$(fc-list :lang=ja 2>/dev/null)" ] || need+=" fonts-droid-fallback"
if [ -n "$need" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need
fi
. "$root/stubs/env.sh"
display=
[ -n "$DISPLAY" ] || display="xvfb-run -a"
$display dotnet test "$root/001_mini/tests/mini.Tests.vbproj" --blame-hang-timeout 2min
