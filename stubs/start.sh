#!/bin/sh
# Starts PridaTor the way a user would, here: builds it and the Windows stand-in, starts the licence
# server stand-in, puts the explorer.exe stand-in first on PATH, creates the registry's Run
# key, starts Xvfb with two screens and a tray where no DISPLAY is set, then runs the program under Mono.
set -e
. "$(dirname "$0")/env.sh"
"$top/stubs/build.sh"
start_license_server

create_run_key

if [ -z "$DISPLAY" ]; then
    start_display
    trayer --align right --widthtype request > /dev/null 2>&1 &
    pids="$pids $!"
    echo "PridaTor runs on DISPLAY=$DISPLAY" >&2
fi

PATH="$top/stubs/bin:$PATH" mono "$top/src/PointerLimiter.App/bin/Debug/net48/PointerLimiterApp.exe"
