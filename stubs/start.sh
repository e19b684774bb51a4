#!/usr/bin/env bash
# Starts the built BrineRia under Xvfb (display $BRINERIA_DISPLAY, default :42) and openbox with the
# stand-ins it needs: the web services (webserver.sh) and the browser (browser/xdg-open on PATH).
set -e
cd "$(dirname "$0")/.."
bash stubs/webserver.sh
display="${BRINERIA_DISPLAY:-:42}"
pgrep -f "Xvfb $display " >/dev/null || { Xvfb "$display" -screen 0 1280x1024x24 >/dev/null 2>&1 & sleep 1; }
# Title bars and close buttons come from a window manager; openbox quits at once if one runs there.
DISPLAY="$display" openbox >/dev/null 2>&1 &
DISPLAY="$display" MONO_IOMAP=all PATH="$PWD/stubs/browser:$PATH" exec mono src/bin/Debug/net48/BrineRia.exe
