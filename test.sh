#!/bin/bash
# Builds both services and their tests and runs every test project under Mono, against the
# PostgreSQL that database/start.sh starts, with the GSM modem and SMTP stand-ins. Stop a running
# service first: it shares the database.
cd "$(dirname "$0")"
shim=$PWD/stubs/modem/tiocm.so
bash database/start.sh || exit 1
set -o pipefail
output=$(mktemp)
passed=0; failed=0; status=0
for project in */tests/*.Tests.vbproj; do
    if ! log=$(dotnet build -nologo -v q "$project"); then
        echo "$log"; status=1; continue
    fi
    out=$(dirname "$project")/bin/Debug/net48
    # The stand-ins the tests talk to: the GSM modem on COM1, the SMTP server on port 2525, and
    # two equipment and a door reader on port 1234.
    stubs/modem/modem.sh start "$out" 1
    /usr/bin/python3 -u -W ignore -m smtpd -n -c DebuggingServer 127.0.0.1:2525 >"$out/smtp.log" 2>&1 &
    smtp=$!
    /usr/bin/python3 stubs/equipment/equipment.py "$out" 1234 modbus:127.0.0.2 modbus:127.0.0.3 reader:127.0.0.4 &
    equipment=$!
    (cd "$out" && LD_PRELOAD=$shim MONO_IOMAP=all \
        timeout 900 mono xunit.console.exe "$(basename "$project" .vbproj).dll" -noshadow) | tee "$output" || status=1
    kill $smtp $equipment
    stubs/modem/modem.sh stop "$out" 1
    read -r total errors fails skipped < <(grep "Total:" "$output" |
        sed -E 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/')
    passed=$((passed + ${total:-0} - ${errors:-0} - ${fails:-0} - ${skipped:-0}))
    failed=$((failed + ${errors:-0} + ${fails:-0}))
done
rm -f "$output"
echo "$passed passed, $failed failed"
exit $status
