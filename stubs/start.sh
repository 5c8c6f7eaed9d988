#!/bin/sh
# Starts PridaTor the way a user would, here: builds it and the Windows stand-in, starts the licence
# server stand-in, puts the explorer.exe/xdg-open stand-ins first on PATH, creates the registry's Run
# key, starts Xvfb with two screens and a tray where no DISPLAY is set, then runs the program under Mono.
set -e
top=$(cd "$(dirname "$0")/.." && pwd)
"$top/stubs/build.sh" > /dev/null

work=$(mktemp -d)
pids=""
trap 'kill $pids 2> /dev/null; rm -rf "$work"' EXIT INT TERM

python3 "$top/stubs/license-server.py" > "$work/port" &
pids="$pids $!"
while [ ! -s "$work/port" ]; do sleep 0.1; done
export POINTERLIMITER_LICENSE_SERVER="http://127.0.0.1:$(cat "$work/port")"

# Every Windows has this key; AutoStart does not create it.
csharp -e 'Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Run").Close();' > /dev/null

if [ -z "$DISPLAY" ]; then
    n=60
    while [ -e "/tmp/.X11-unix/X$n" ] || [ -e "/tmp/.X$n-lock" ]; do n=$((n + 1)); done
    Xvfb ":$n" +xinerama -screen 0 1280x800x24 -screen 1 1024x768x24 > /dev/null 2>&1 &
    pids="$pids $!"
    export DISPLAY=":$n"
    while [ ! -e "/tmp/.X11-unix/X$n" ]; do sleep 0.1; done
    trayer --align right --widthtype request > /dev/null 2>&1 &
    pids="$pids $!"
    echo "PridaTor runs on DISPLAY=$DISPLAY" >&2
fi

PATH="$top/stubs/bin:$PATH" mono "$top/002_PointerLimiterApp/src/bin/Debug/net48/PointerLimiterApp.exe"
