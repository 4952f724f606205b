#!/usr/bin/env bash
# Starts the screenshot program (FendaVel.nspScreen) under the current DISPLAY, or, when none is set, in Xvfb
# with a window manager (openbox) and a system tray (trayer) for its tray icon.
# Arguments go to the program (e.g. /full /opslaan). Build first with ./build.sh --no-test.
cd "$(dirname "$0")"
export MONO_IOMAP=all
export TEMP="${TEMP:-/tmp}"
exe=FendaVel.nspScreen/bin/Debug/FendaVelnspScreen.exe
# Mono's processes are named after the binary that runs them: a link to mono named after the
# program lets its check for a copy that already runs (GetProcessesByName) find that copy.
mono="${exe%.exe}"
[ -x "$mono" ] || ln -f "$(readlink -f "$(command -v mono)")" "$mono" 2>/dev/null \
    || cp "$(readlink -f "$(command -v mono)")" "$mono"
if [ -n "${DISPLAY:-}" ]; then exec "$mono" "$exe" "$@"; fi
exec xvfb-run -a -s "-screen 0 1024x768x24" bash -c '
    # openbox without its default key bindings: they take the Print key, the hotkey of the program
    rc=$(mktemp --suffix=.xml); echo "<openbox_config xmlns=\"http://openbox.org/3.4/rc\"/>" >"$rc"
    openbox --config-file "$rc" >/dev/null 2>&1 &
    trayer --edge bottom --align right --widthtype pixel --width 120 --height 32 >/dev/null 2>&1 &
    sleep 1
    exec "${0%.exe}" "$0" "$@"' "$exe" "$@"
