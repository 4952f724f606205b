#!/usr/bin/env bash
# Starts the screenshot program (004) under the current DISPLAY, or in Xvfb when none is set.
# Arguments go to the program (e.g. /full /opslaan). Build first with ./build.sh --no-test.
cd "$(dirname "$0")"
export MONO_IOMAP=all
export TEMP="${TEMP:-/tmp}"
exe=004_FendaVelnspScreen/src/bin/Debug/FendaVelnspScreen.exe
if [ -n "${DISPLAY:-}" ]; then exec mono "$exe" "$@"; fi
exec xvfb-run -a -s "-screen 0 1024x768x24" mono "$exe" "$@"
