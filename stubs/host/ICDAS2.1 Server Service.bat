#!/bin/bash
# Stand-in for the Windows batch files that restart a service ("ICDAS2.1 Local Service.bat" is a
# link to this file): the service starts it from its own folder (General, CheckDatabaseConnection).
# Stops the service running under Mono's service host from this folder, if any, and starts it again.
cd "$(dirname "$0")"
if [ -f service.lock ]; then
    pid=$(cat service.lock)
    kill -TERM "$pid" 2>/dev/null && while kill -0 "$pid" 2>/dev/null; do sleep 0.5; done
    rm -f service.lock
fi
MONO_IOMAP=all setsid mono mono-service.exe -l:service.lock -d:"$PWD" ICDAS2*Service.exe &>/dev/null </dev/null &
