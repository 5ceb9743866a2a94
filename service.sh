#!/bin/bash
# ./service.sh start server  starts PostgreSQL (database/start.sh), builds the server service and
#                            starts it under Mono's service host in its output folder.
# ./service.sh stop server   stops it (OnStop runs).
set -e
cd "$(dirname "$0")"
case "$2" in
    server) project=002_ICDAS2ServerService/src; bat="ICDAS2.1 Server Service.bat" ;;
    *) echo "usage: $0 start|stop server" >&2; exit 2 ;;
esac
bin=$PWD/$project/bin/Debug/net48
case "$1" in
    start)
        bash database/start.sh
        dotnet build -nologo -v q $project >/dev/null
        cp /usr/lib/mono/4.5/mono-service.exe "stubs/host/$bat" "$bin/"
        # The shim that stubs/modem/modem.sh builds lets the service use the modem stand-in's pty.
        [ -f stubs/modem/tiocm.so ] && export LD_PRELOAD=$PWD/stubs/modem/tiocm.so
        "$bin/$bat" ;;
    stop)
        pid=$(cat "$bin/service.lock")
        kill -TERM "$pid"
        while kill -0 "$pid" 2>/dev/null; do sleep 0.5; done
        rm -f "$bin/service.lock" ;;
    *) echo "usage: $0 start|stop server" >&2; exit 2 ;;
esac
