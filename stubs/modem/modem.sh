#!/bin/bash
# Stand-in for a GSM modem (README). modem.sh start <folder> <n> links a pseudo-terminal at
# <folder>/COM<n> to responder.py, which records each message in <folder>/COM<n>.messages, and
# builds tiocm.so, which the service needs in LD_PRELOAD to use the pty as a serial port.
# modem.sh stop <folder> <n> ends it.
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=$(mkdir -p "$2" && cd "$2" && pwd)/COM$3
case "$1" in
    start)
        [ "$here/tiocm.so" -nt "$here/tiocm.c" ] || gcc -shared -fPIC -o "$here/tiocm.so" "$here/tiocm.c" -ldl
        setsid socat pty,raw,echo=0,ignoreeof,link="$port" \
            EXEC:"/usr/bin/python3 -u '$here/responder.py' '$port.messages'" </dev/null &>/dev/null &
        echo $! > "$port.pid"
        while [ ! -e "$port" ]; do sleep 0.1; done ;;
    stop)
        kill "$(cat "$port.pid")" && rm -f "$port.pid" ;;
esac
