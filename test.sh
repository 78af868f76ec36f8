#!/usr/bin/env bash
# Builds everything, starts the SQL Server stand-in on a fresh database and the web host (run.sh),
# with the library's test pages as a second application at /lib, runs every test project, and
# stops what it started.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build
mkdir -p .run
rm -f .run/test.db*
DATAFORM_DB=.run/test.db DATAFORM_APPS=/lib:$PWD/002_Priromex/tests/Pages ./run.sh > .run/test-run.log 2>&1 &
runner=$!
trap 'kill $runner 2>/dev/null; wait $runner 2>/dev/null || true' EXIT
for _ in $(seq 60); do
  curl -sf -o /dev/null -m 60 http://127.0.0.1:8080/DataForm.aspx && break
  sleep 1
done
dotnet test --no-build
