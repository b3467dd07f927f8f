#!/bin/bash
# Starts evraTor's sample installation on this machine, under Mono's mono-service:
#   the SQL Server stand-in (stubs/sqlserver) over a new database made from db/schema.sql and
#   db/sample.sql (pc_name = this host's name), the controller stand-in (stubs/controller) for the
#   sample bus (slaves 1 and 2 on 127.0.0.1:5020), then the service for each group named:
#     main    group 1 (the main, UDP 11100)       backup  group 2 (its backup, UDP 11101)
# Usage: start.sh [main] [backup]     (no group: main)      start.sh stop [...]  (= stop.sh ...)
# Each group runs from its own copy of the build output and of sample/MainApp under $EVRA_RUN
# (default 003_evraTor/run, git-ignored): run/<group>/bin (evraTor.exe.config: applicationPath,
# myNetGroupID), run/<group>/MainApp (Log, PolEvt<n>, serviceUIQueueIn), run/<group>/eventlog
# (MONO_EVENTLOG_TYPE=local), run/<group>/evraTor.lock (the pid). Stand-ins log to run/*.log.
# A stand-in already running is kept (and its database), and so is each group's evraTor.exe.config
# (what saveToAppConfig wrote stays); a new database makes the groups' copies anew.
# Environment: EVRA_RUN, EVRA_BIN (the build output; default: the newest src/bin/*/net48),
#   EVRA_SQL_PORT (1433), EVRA_CTL_PORT (5020), EVRA_CTL_ARGS (more controller arguments),
#   EVRA_SQL (more T-SQL scripts run after sample.sql), EVRA_SET ("key=value ..." appSettings).
set -e
HERE=$(cd "$(dirname "$0")" && pwd)
ROOT=$(dirname "$HERE")
[ "$1" = stop ] && { shift; exec "$HERE/stop.sh" "$@"; }
RUN=${EVRA_RUN:-$HERE/run}
SQL_PORT=${EVRA_SQL_PORT:-1433}
CTL_PORT=${EVRA_CTL_PORT:-5020}
mkdir -p "$RUN"
[ -e "$RUN/.gitignore" ] || echo '*' > "$RUN/.gitignore"

alive() { [ -f "$1" ] && kill -0 "$(cat "$1")" 2>/dev/null; }
waitport() {
    for i in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.1; done
    echo "nothing listens on port $1: see $2" >&2; return 1
}

BIN=${EVRA_BIN:-$(ls -dt "$HERE"/src/bin/*/net48 2>/dev/null | head -1)}
if [ ! -f "$BIN/evraTor.exe" ]; then
    dotnet build "$HERE/src/evraTor.csproj"
    BIN=$HERE/src/bin/Debug/net48
fi

if ! alive "$RUN/sqlserver.pid"; then                   # a new database: the groups start anew too
    rm -f "$RUN/evraTor.db"
    for g in main backup; do alive "$RUN/$g/evraTor.lock" || rm -rf "${RUN:?}/$g"; done
    INIT=(--init "$HERE/db/schema.sql" --init "$HERE/db/sample.sql")
    if [ "$CTL_PORT" != 5020 ]; then
        echo "update Network set Phone = '127.0.0.1:$CTL_PORT' where Phone = '127.0.0.1:5020';" > "$RUN/port.sql"
        INIT+=(--init "$RUN/port.sql")
    fi
    for f in $EVRA_SQL; do INIT+=(--init "$f"); done
    nohup python3 -u "$ROOT/stubs/sqlserver/tdsserver.py" --port "$SQL_PORT" --db "$RUN/evraTor.db" \
        "${INIT[@]}" -v HOSTNAME="$(hostname)" > "$RUN/sqlserver.log" 2>&1 &
    echo $! > "$RUN/sqlserver.pid"
    waitport "$SQL_PORT" "$RUN/sqlserver.log"
fi
if ! alive "$RUN/controller.pid"; then
    touch "$RUN/controller.feed"
    nohup python3 -u "$ROOT/stubs/controller/controller.py" --port "$CTL_PORT" --slaves 1,2 \
        --feed "$RUN/controller.feed" $EVRA_CTL_ARGS > "$RUN/controller.log" 2>&1 &
    echo $! > "$RUN/controller.pid"
    waitport "$CTL_PORT" "$RUN/controller.log"
fi

[ $# -eq 0 ] && set -- main
for g in "$@"; do
    case $g in main) id=1 ;; backup) id=2 ;; *) echo "unknown group $g (main, backup)" >&2; exit 2 ;; esac
    G=$RUN/$g
    if alive "$G/evraTor.lock"; then echo "$g (group $id) already runs, pid $(cat "$G/evraTor.lock")"; continue; fi
    rm -f "$G/evraTor.lock"                              # stale lock: mono-service would exit silently
    mkdir -p "$G/bin" "$G/MainApp" "$G/eventlog"
    cp "$BIN"/evraTor.exe "$BIN"/libmodbusm.so "$G/bin/"
    [ -f "$G/bin/evraTor.exe.config" ] || cp "$BIN"/evraTor.exe.config "$G/bin/"
    cp "$BIN"/evraTor.pdb "$G/bin/" 2>/dev/null || true
    for f in "$HERE"/sample/MainApp/*; do
        sed "s/127\.0\.0\.1,1433/127.0.0.1,$SQL_PORT/" "$f" > "$G/MainApp/$(basename "$f")"
    done
    for kv in "applicationPath=$G/MainApp" "myNetGroupID=$id" $EVRA_SET; do
        k=${kv%%=*}; v=${kv#*=}
        sed -i "s|<add key=\"$k\" value=\"[^\"]*\"|<add key=\"$k\" value=\"$v\"|" "$G/bin/evraTor.exe.config"
    done
    MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:$G/eventlog \
        mono-service -d:"$G/bin" -l:"$G/evraTor.lock" "$G/bin/evraTor.exe"
    for i in $(seq 50); do alive "$G/evraTor.lock" && break; sleep 0.1; done
    alive "$G/evraTor.lock" || { echo "$g (group $id) did not start" >&2; exit 1; }
    echo "$g (group $id) started, pid $(cat "$G/evraTor.lock"); log: $G/MainApp/Log/evraTorLog${id}_*.txt"
done
