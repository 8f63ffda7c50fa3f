#!/usr/bin/env bash
# Stops what ./start.sh started, by the PIDs it saved in run/pids.
cd "$(dirname "$0")"
for pidfile in run/pids/*; do
    [ -e "$pidfile" ] || continue
    kill "$(cat "$pidfile")" 2>/dev/null
    rm -f "$pidfile"
done
exit 0
