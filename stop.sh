#!/usr/bin/env bash
# Stops what ./start.sh started, by the PIDs it saved in run/pids (and PostgreSQL if it started it).
cd "$(dirname "$0")"
if [ -e run/pids/postgresql ]; then
    pg_ctlcluster "$(cat run/pids/postgresql)" main stop
    rm -f run/pids/postgresql
fi
for pidfile in run/pids/*; do
    [ -e "$pidfile" ] || continue
    kill "$(cat "$pidfile")" 2>/dev/null
    rm -f "$pidfile"
done
exit 0
