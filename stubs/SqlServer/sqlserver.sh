#!/usr/bin/env bash
# Starts or stops the SQL Server stand-in (stubs/SqlServer, built by `dotnet build Backend.sln`)
# on 127.0.0.1:$SQLSERVER_PORT (default 14330), with a new, empty data folder each start.
# Login "sa", password $SQLSERVER_SA_PASSWORD (default StandIn#1).
# Usage: stubs/SqlServer/sqlserver.sh start|stop
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
port="${SQLSERVER_PORT:-14330}"
state="${TMPDIR:-/tmp}/sqlserver-standin-$port"

stop() {
    if [ -f "$state/pid" ]; then
        kill "$(cat "$state/pid")" 2>/dev/null || true
        rm -f "$state/pid"
    fi
    rm -rf "$state/data"
}

case "${1:-}" in
start)
    stop
    mkdir -p "$state/data"
    SQLSERVER_DATA="$state/data" nohup mono "$here/bin/Debug/SqlServerStandIn.exe" "$port" >"$state/log" 2>&1 &
    echo $! >"$state/pid"
    for _ in $(seq 100); do
        kill -0 "$(cat "$state/pid")" 2>/dev/null || break
        if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then exit 0; fi
        sleep 0.1
    done
    echo "SQL Server stand-in did not start:" >&2
    cat "$state/log" >&2
    stop
    exit 1
    ;;
stop) stop ;;
*) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
