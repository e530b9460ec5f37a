#!/bin/bash
# Builds the program, its stand-ins and the tests, then runs the tests under Mono (Xvfb and the
# openbox window manager, which maximises windows, when there is no DISPLAY). Ends with "N passed, N failed".
set -eo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/ImageInClip.Tests.vbproj -nologo -v q
if [ -z "$DISPLAY" ]; then
  Xvfb :98 -screen 0 1280x1024x24 & xvfb=$!
  export DISPLAY=:98
  sleep 1
  openbox & wm=$!
  trap 'kill $wm; wait $wm; kill $xvfb' EXIT
  sleep 1
fi
export MONO_IOMAP=all ComSpec="$PWD/stubs/cmd"
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
status=0
mono --debug "$runner" tests/bin/Debug/net48/ImageInClip.Tests.dll -noshadow -parallel none | tee tests/bin/xunit.out || status=$?
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' tests/bin/xunit.out |
  { read -r t e f s; echo "$((t - e - f - s)) passed, $((e + f)) failed, $s skipped"; }
exit $status
