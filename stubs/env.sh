# Sourced by stubs/start.sh and tests/run.sh: starts the stand-in services of one run on this
# machine and stops them again when the run ends.
top=$(cd "$(dirname "$0")/.." && pwd)
work=$(mktemp -d)
pids=""
trap 'kill $pids 2> /dev/null; rm -rf "$work"' EXIT
trap 'exit 1' INT TERM

# The licence server stand-in, on a free port of this machine.
start_license_server() {
    python3 "$top/stubs/license-server.py" > "$work/port" &
    pids="$pids $!"
    while [ ! -s "$work/port" ]; do sleep 0.1; done
    export POINTERLIMITER_LICENSE_SERVER="http://127.0.0.1:$(cat "$work/port")"
}

# Xvfb with two screens, which Mono sees as two displays, on a free display number.
start_display() {
    n=60
    while [ -e "/tmp/.X11-unix/X$n" ] || [ -e "/tmp/.X$n-lock" ]; do n=$((n + 1)); done
    Xvfb ":$n" +xinerama -screen 0 1280x800x24 -screen 1 1024x768x24 > /dev/null 2>&1 &
    pids="$pids $!"
    export DISPLAY=":$n"
    while [ ! -e "/tmp/.X11-unix/X$n" ]; do sleep 0.1; done
}

# The registry's Run key in Mono's registry under $HOME: every Windows has it, AutoStart does not create it.
create_run_key() {
    csharp -e 'Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Run").Close();' > /dev/null
}
