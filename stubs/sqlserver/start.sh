#!/usr/bin/env bash
# Stands in for SQL Server, the system's database server: (re)creates the database in PostgreSQL
# (reload.sh) and starts the TDS listener on 127.0.0.1:<port> in the background.
# Connection string for the program:
#   Data Source=127.0.0.1,<port>;Initial Catalog=CorporateV10;User ID=sa;Password=standin;Encrypt=False
# Usage: start.sh [port] [database]   (defaults 14330, corporatev10); log /tmp/sqlstandin-<port>.log
set -euo pipefail
here="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
port="${1:-14330}"
db="${2:-corporatev10}"

"$here/reload.sh" "$db"

dll="$here/bin/Release/net10.0/SqlServerStandIn.dll"
if [ ! -f "$dll" ] || [ -n "$(find "$here" -maxdepth 1 \( -name '*.vb' -o -name '*.vbproj' \) -newer "$dll")" ]; then
    if ! dotnet build "$here/SqlServerStandIn.vbproj" -c Release -nologo -v q >/tmp/sqlstandin-build.log 2>&1; then
        cat /tmp/sqlstandin-build.log >&2
        exit 1
    fi
fi

pidfile="/tmp/sqlstandin-$port.pid"
if [ -f "$pidfile" ]; then
    old="$(cat "$pidfile")"
    if [ -n "$old" ] && grep -q SqlServerStandIn "/proc/$old/cmdline" 2>/dev/null; then
        kill "$old" 2>/dev/null || true
        for _ in $(seq 1 50); do kill -0 "$old" 2>/dev/null || break; sleep 0.1; done
    fi
    rm -f "$pidfile"
fi

nohup dotnet "$dll" "$port" "$db" >"/tmp/sqlstandin-$port.log" 2>&1 </dev/null &
pid=$!
echo "$pid" >"$pidfile"
for _ in $(seq 1 150); do
    if ! kill -0 "$pid" 2>/dev/null; then
        echo "SQL Server stand-in failed to start; see /tmp/sqlstandin-$port.log" >&2
        cat "/tmp/sqlstandin-$port.log" >&2
        exit 1
    fi
    if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then exit 0; fi
    sleep 0.1
done
echo "SQL Server stand-in did not open port $port" >&2
exit 1
