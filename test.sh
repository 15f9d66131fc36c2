#!/bin/bash
# Builds, starts the services on a fresh database, runs the tests, stops the services.
# Last line: "N passed, N failed"; exits non-zero if any failed or none ran.
cd "$(dirname "$0")" || exit 1
trap 'scripts/services.sh stop >/dev/null 2>&1' EXIT
scripts/services.sh stop >/dev/null 2>&1   # a running app would keep the old database's type cache
if ! scripts/services.sh start fresh; then echo "0 passed, 0 failed"; exit 1; fi
target=tests/iKnowledgeBase.Tests/iKnowledgeBase.Tests.vbproj
out=$(mktemp)
dotnet test "$target" 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
# Sums "Failed:  0, Passed:  3" over every test project.
read -r passed failed < <(grep -oE 'Failed: *[0-9]+, Passed: *[0-9]+' "$out" |
    awk -F'[:,]' '{f += $2; p += $4} END {print p + 0, f + 0}')
rm -f "$out"
echo "$passed passed, $failed failed"
[ "$failed" = 0 ] && [ "$passed" -gt 0 ] && [ "$rc" = 0 ]
