#!/usr/bin/env bash
# Starts the screenshot program (004) under the current DISPLAY, or, when none is set, in Xvfb
# with a window manager (openbox) and a system tray (trayer) for its tray icon.
# Arguments go to the program (e.g. /full /opslaan). Build first with ./build.sh --no-test.
cd "$(dirname "$0")"
export MONO_IOMAP=all
export TEMP="${TEMP:-/tmp}"
exe=004_FendaVelnspScreen/src/bin/Debug/FendaVelnspScreen.exe
if [ -n "${DISPLAY:-}" ]; then exec mono "$exe" "$@"; fi
exec xvfb-run -a -s "-screen 0 1024x768x24" bash -c '
    openbox >/dev/null 2>&1 &
    trayer --edge bottom --align right --widthtype pixel --width 120 --height 32 >/dev/null 2>&1 &
    sleep 1
    exec mono "$0" "$@"' "$exe" "$@"
