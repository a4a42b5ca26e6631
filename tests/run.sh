#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under Mono on a virtual display with a
# window manager: Mono raises a window's Activated, where FrmDownload starts, only under one.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/ConnectionNET.Tests -nologo -v q
cd tests/ConnectionNET.Tests/bin/Debug/net48
export MONO_IOMAP=all
xvfb-run -a -s "-screen 0 1024x768x24" bash -c 'openbox & until xprop -root _NET_SUPPORTING_WM_CHECK | grep -q window; do sleep 0.2; done; mono xunit.console.exe ConnectionNET.Tests.dll -parallel none' | tee ../test.log
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\).*/\1 \2 \3/p' ../test.log | awk '{ print $1 - $2 - $3 " passed, " $2 + $3 " failed" }'
