#!/bin/sh
# Builds the given project (default: the tray program, which builds the core too) and the Windows
# stand-in, then maps the core's Windows DLLs to the stand-in beside every PointerLimiter.dll built.
set -e
top=$(cd "$(dirname "$0")/.." && pwd)
gcc -shared -fPIC -O2 -o "$top/stubs/win32/libwin32stub.so" "$top/stubs/win32/win32stub.c" -lX11 -lXinerama -lpthread
dotnet build "$top/${1:-src/PointerLimiter.App/PointerLimiterApp.vbproj}" -nologo -v:q
find "$top" -path '*/bin/*' -name PointerLimiter.dll | while read -r dll; do
    {
        echo '<configuration>'
        for lib in user32 gdi32 kernel32 hid; do
            echo "  <dllmap dll=\"$lib.dll\" target=\"$top/stubs/win32/libwin32stub.so\"/>"
        done
        echo '</configuration>'
    } > "$dll.config"
done
