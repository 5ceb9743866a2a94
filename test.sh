#!/bin/bash
# Builds both services and their tests and runs every test project under Mono, against the
# PostgreSQL that database/start.sh starts. Stop a running service first: it shares the database.
cd "$(dirname "$0")"
bash database/start.sh || exit 1
set -o pipefail
output=$(mktemp)
passed=0; failed=0; status=0
for project in */tests/*.Tests.vbproj; do
    if ! log=$(dotnet build -nologo -v q "$project"); then
        echo "$log"; status=1; continue
    fi
    (cd "$(dirname "$project")/bin/Debug/net48" &&
        MONO_IOMAP=all mono xunit.console.exe "$(basename "$project" .vbproj).dll" -noshadow) | tee "$output" || status=1
    read -r total errors fails skipped < <(grep "Total:" "$output" |
        sed -E 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/')
    passed=$((passed + ${total:-0} - ${errors:-0} - ${fails:-0} - ${skipped:-0}))
    failed=$((failed + ${errors:-0} + ${fails:-0}))
done
rm -f "$output"
echo "$passed passed, $failed failed"
exit $status
