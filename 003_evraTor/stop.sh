#!/bin/bash
# Stops what start.sh started: each group named (main, backup) with kill -TERM of the pid in its
# lock, which makes mono-service call OnStop ("EvraTor STOP", polling positions saved); "standins"
# ends the SQL and controller stand-ins. No argument: both groups, then the stand-ins.
HERE=$(cd "$(dirname "$0")" && pwd)
RUN=${EVRA_RUN:-$HERE/run}
[ $# -eq 0 ] && set -- main backup standins
for g in "$@"; do
    case $g in
    main|backup)
        L=$RUN/$g/evraTor.lock
        [ -f "$L" ] || continue
        pid=$(cat "$L")
        if kill -TERM "$pid" 2>/dev/null; then
            for i in $(seq 100); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
            kill -0 "$pid" 2>/dev/null && { echo "$g did not stop in 10 s: killed" >&2; kill -9 "$pid"; }
            echo "$g stopped"
        fi
        rm -f "$L" ;;
    standins)
        for p in sqlserver controller; do
            [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null && echo "$p stopped"
            rm -f "$RUN/$p.pid"
        done ;;
    *) echo "unknown: $g (main, backup, standins)" >&2; exit 2 ;;
    esac
done
