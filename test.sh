#!/usr/bin/env bash
# Builds, starts the same stack as start.sh, runs the tests in tests/ and stops what it started.
# Its exit code is the tests'.
set -uo pipefail
cd "$(dirname "$0")"
log=${TMPDIR:-/tmp}/cgwebquery-start.log

bash start.sh > "$log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null; wait $server 2>/dev/null' EXIT

for second in $(seq 1 180); do
    curl -sf -o /dev/null http://127.0.0.1:8080/cgWebQuery.aspx && break
    if ! kill -0 $server 2>/dev/null || [ "$second" = 180 ]; then
        cat "$log"; echo "cgWebQuery did not start"; exit 1
    fi
    sleep 1
done

dotnet test tests/cgWebQuery.Tests.vbproj -nologo
