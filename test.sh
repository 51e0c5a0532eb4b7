#!/usr/bin/env bash
# Starts the page on a fresh database (start.sh), builds the tests and runs them against it.
set -euo pipefail
ROOT="$(cd "$(dirname "$0")" && pwd)"
RUN="$ROOT/.run"
for pidfile in "$RUN/nginx/nginx.pid" "$RUN/fastcgi.pid" "$RUN/db/mariadb.pid"; do
  [ -f "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true
done
sleep 2
rm -rf "$RUN"
"$ROOT/start.sh"
dotnet build "$ROOT/tests/Tests.vbproj" -nologo -v q
set +e
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" "$ROOT/tests/bin/Tests.dll" | tee "$RUN/tests.log"
status=${PIPESTATUS[0]}
set -e
# xunit's summary line: "=== TEST EXECUTION SUMMARY ===" then "Tests.dll  Total: N, Errors: N, Failed: N, Skipped: N, Time: ..."
total=$(grep -oP 'Total: \K[0-9]+' "$RUN/tests.log" | tail -1)
failed=$(grep -oP 'Failed: \K[0-9]+' "$RUN/tests.log" | tail -1)
skipped=$(grep -oP 'Skipped: \K[0-9]+' "$RUN/tests.log" | tail -1)
echo "$((${total:-0} - ${failed:-0} - ${skipped:-0})) passed, ${failed:-0} failed"
exit $status
