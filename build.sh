#!/usr/bin/env bash
# Builds every part (Backend.sln, the native stand-in in stubs/win32) and runs all tests under
# Mono in Xvfb. Installs from Debian's packages what a new machine lacks.
set -euo pipefail
cd "$(dirname "$0")"

need=()
for pkg in mono-complete xvfb xauth openbox trayer gcc make libx11-dev libsqlite3-0; do
    dpkg -s "$pkg" >/dev/null 2>&1 || need+=("$pkg")
done
if [ ${#need[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

if [ -f stubs/win32/Makefile ]; then make -s -C stubs/win32; fi
dotnet build Backend.sln -nologo -v:q

[ "${1:-}" = "--no-test" ] && exit 0

# The database tests talk to the SQL Server stand-in; it stops when this script ends.
bash stubs/SqlServer/sqlserver.sh start
trap 'bash stubs/SqlServer/sqlserver.sh stop' EXIT

export MONO_IOMAP=all
export TEMP="${TEMP:-/tmp}"
runner="$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe"
log="$(mktemp)"
set +e
xvfb-run -a -s "-screen 0 1024x768x24" mono "$runner" tests/bin/Debug/Backend.Tests.dll -parallel none -noshadow 2>&1 | tee "$log"
set -e
summary="$(grep -E 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' "$log" | tail -1)"
rm -f "$log"
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
if [ -z "$summary" ]; then total=0; errors=1; failed=0; skipped=0; fi
passed=$((total - failed - skipped))
echo "$passed passed, $((failed + errors)) failed"
[ "$((failed + errors))" -eq 0 ] && [ "$passed" -gt 0 ]
