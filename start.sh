#!/bin/bash
# Starts one program from bin/ with the stand-ins it needs from stubs/ (see README) and stops them
# again when the program ends. Usage: ./start.sh service|helper|admin|uc
cd "$(dirname "$0")/bin" || exit 1
export MONO_IOMAP=all
pids=()
stop() { for ((i = ${#pids[@]} - 1; i >= 0; i--)); do kill "${pids[i]}" 2>/dev/null; wait "${pids[i]}" 2>/dev/null; done; }
trap stop EXIT
trap exit INT TERM
listening() { (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }
# SQL Server stand-in on the port that AccessControl.ini names (unless one answers there already),
# its database file and its log in bin/.
sqlserver() {
  port=$(sed -n 's/.*Data Source=[^,;]*,\([0-9]*\).*/\1/p' AccessControl.ini)
  listening "$port" && return
  dotnet ../stubs/sqlserver/bin/sqlserver.dll --port "$port" --db AccessControl.db --schema ../db/schema.sql \
    --user sa --password 'AccessControl1!' > sqlserver.log 2>&1 & pids+=($!)
  for i in $(seq 50); do listening "$port" && break; sleep 0.2; done
}
# A display for the windows: Xvfb when none is set.
display() {
  [ -n "$DISPLAY" ] && return
  n=90; while [ -e /tmp/.X$n-lock ]; do n=$((n + 1)); done
  setsid Xvfb :$n -screen 0 1280x1024x24 > /dev/null 2>&1 & pids+=($!)
  export DISPLAY=:$n; sleep 1
}
case "$1" in
  service)
    sqlserver
    mkdir -p EventLog; export MONO_EVENTLOG_TYPE=local:$PWD/EventLog
    rm -f /tmp/secMngService.lock
    mono-service --no-daemon -l:/tmp/secMngService.lock -d:"$PWD" secMngService.exe & pids+=($!)
    echo "secMngService runs; stop it with Ctrl+C or: kill $$" ;;
  helper)
    display
    mono secMngServiceUI.exe & pids+=($!) ;;
  admin)
    sqlserver; display
    PATH=$PWD/../stubs/hostprograms:$PATH mono ixteNia.exe & pids+=($!) ;;
  uc)
    display
    socat pty,raw,echo=0,link=/tmp/uc-com1 pty,raw,echo=0,link=/tmp/uc-dev1 & pids+=($!)
    rm -f /tmp/uc-events; mkfifo /tmp/uc-events
    sleep infinity > /tmp/uc-events & pids+=($!)
    sleep 1
    python3 ../stubs/modbusdevice/modbusdevice.py --data ../stubs/modbusdevice/controllers.dat --tcp 15040 --rtu /tmp/uc-dev1 < /tmp/uc-events & pids+=($!)
    MODBUSM_COM1=/tmp/uc-com1 MODBUSM_LINE0="Intel(R) 536EP Modem=127.0.0.1:15040" mono UC.exe & pids+=($!) ;;
  *) echo "usage: $0 service|helper|admin|uc"; exit 1 ;;
esac
wait "${pids[-1]}"
