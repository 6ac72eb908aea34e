#!/usr/bin/env bash
# Turbo GPX under Mono.
#   bash turbogpx.sh test            build, then run the tests (xunit) in a virtual display
#   bash turbogpx.sh start [args]    build if needed, then start the program
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete libgdiplus xvfb xauth
fi
# Mono knows IANA time-zone ids only: a zoneinfo mirror that also names "Tokyo Standard Time".
export TZDIR="${TMPDIR:-/tmp}/turbogpx-zoneinfo" MONO_IOMAP=all
if [ ! -e "$TZDIR/Tokyo Standard Time" ]; then
  mkdir -p "$TZDIR" && cp -rs /usr/share/zoneinfo/. "$TZDIR/"
  ln -sfn /usr/share/zoneinfo/Asia/Tokyo "$TZDIR/Tokyo Standard Time"
fi
run() { if [ -n "$DISPLAY" ]; then "$@"; else xvfb-run -a "$@"; fi; }
case "$1" in
  test)
    dotnet build tests/TurboGPX.Tests/TurboGPX.Tests.vbproj -nologo -v q -clp:NoSummary
    runner="$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: *//')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
    set +e
    run mono "$runner" tests/TurboGPX.Tests/bin/Debug/net48/TurboGPX.Tests.dll -parallel none -noshadow | tee /tmp/turbogpx-test.log
    rc=${PIPESTATUS[0]}
    sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/echo "$((\1-\2-\3-\4)) passed, $((\2+\3)) failed, \4 skipped"/p' /tmp/turbogpx-test.log | tail -1 | bash
    exit $rc ;;
  start)
    shift
    [ -f src/bin/Debug/net48/TurboGPX.exe ] || dotnet build src/TurboGPX.vbproj -nologo -v q -clp:NoSummary
    run mono src/bin/Debug/net48/TurboGPX.exe "$@" ;;
  *) echo "usage: bash turbogpx.sh test | start [args]" >&2; exit 2 ;;
esac
