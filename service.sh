#!/bin/bash
# ./service.sh start server|local  starts PostgreSQL (database/start.sh), builds the service and
#                                  starts it under Mono's service host in its output folder; the
#                                  local service with the equipment stand-ins (stubs/equipment).
# ./service.sh stop server|local   stops it (OnStop runs), and the equipment stand-ins.
set -e
cd "$(dirname "$0")"
case "$2" in
    server) project=002_ICDAS2ServerService/src; bat="ICDAS2.1 Server Service.bat" ;;
    local) project=001_ICDAS2LocalService/src; bat="ICDAS2.1 Local Service.bat" ;;
    *) echo "usage: $0 start|stop server|local" >&2; exit 2 ;;
esac
bin=$PWD/$project/bin/Debug/net48
case "$1" in
    start)
        bash database/start.sh
        dotnet build -nologo -v q $project >/dev/null
        cp /usr/lib/mono/4.5/mono-service.exe "stubs/host/$bat" "$bin/"
        if [ "$2" = local ]; then
            # Two equipment (temperature 5.0 and 25.0, humidity 45.0 and 60.0) and a door reader.
            [ -f "$bin/127.0.0.2.registers" ] || echo 50,450 >"$bin/127.0.0.2.registers"
            [ -f "$bin/127.0.0.3.registers" ] || echo 250,600 >"$bin/127.0.0.3.registers"
            [ -f "$bin/127.0.0.4.access" ] || echo 1001,Operator >"$bin/127.0.0.4.access"
            setsid /usr/bin/python3 stubs/equipment/equipment.py "$bin" 1234 modbus:127.0.0.2 \
                modbus:127.0.0.3 reader:127.0.0.4 </dev/null &>/dev/null &
            echo $! >"$bin/equipment.pid"
        fi
        # The shim that stubs/modem/modem.sh builds lets the service use the modem stand-in's pty.
        [ -f stubs/modem/tiocm.so ] && export LD_PRELOAD=$PWD/stubs/modem/tiocm.so
        "$bin/$bat" ;;
    stop)
        pid=$(cat "$bin/service.lock")
        kill -TERM "$pid"
        while kill -0 "$pid" 2>/dev/null; do sleep 0.5; done
        rm -f "$bin/service.lock"
        if [ -f "$bin/equipment.pid" ]; then kill "$(cat "$bin/equipment.pid")"; rm "$bin/equipment.pid"; fi ;;
    *) echo "usage: $0 start|stop server|local" >&2; exit 2 ;;
esac
