#!/bin/sh
# Builds both parts, the tests and the Windows stand-in, then runs every test under Mono inside a
# fresh Xvfb with the stand-ins in place. Ends with the line "N passed, N failed".
set -e
. "$(dirname "$0")/../stubs/env.sh"
"$top/stubs/build.sh" tests/PointerLimiter.Tests/PointerLimiter.Tests.vbproj
export XDG_CONFIG_HOME="$work/config" POINTERLIMITER_SPOTLIGHT="$work/spotlight" POINTERLIMITER_STUB_LOG="$work/stub.log"
start_license_server
start_display

runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# A registry of the run's own (Mono keeps it under $HOME) and the explorer.exe stand-in first on PATH.
export HOME="$work/home" PATH="$top/stubs/bin:$PATH"
mkdir -p "$HOME"
create_run_key
status=0
# Without an app domain the runner is the entry assembly, whose path AutoStart writes to the Run key.
mono "$runner" "$top/tests/PointerLimiter.Tests/bin/Debug/net48/PointerLimiter.Tests.dll" \
    -parallel none -noshadow -appdomains denied > "$work/out" 2> "$work/err" || status=$?
cat "$work/out"
[ "$status" -eq 0 ] || cat "$work/err"
set -- $(sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$work/out") 0 0 0 0
echo "$(($1 - $2 - $3 - $4)) passed, $(($2 + $3)) failed"
[ "$status" -eq 0 ] && [ "$1" -gt 0 ]
