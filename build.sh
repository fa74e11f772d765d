#!/usr/bin/env bash
# Builds what compiles and runs the tests under Mono.
#   ./build.sh          build
#   ./build.sh test     build, start the stand-ins, run every test project, print "N passed, N failed"
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

# The projects that compile; the rest join as they do.
PROJECTS="001_NorreLioClasses/src/NorreLioClasses.vbproj"
TESTS="tests/NorreLio.Classes.Tests/NorreLio.Classes.Tests.vbproj"

build() {
  dotnet build stubs/SqlServer/SqlServer.csproj -c Release -nologo -v q >/dev/null || return 1
  for p in $PROJECTS $TESTS; do
    dotnet build "$p" -c Release -nologo -v q || return 1
  done
}

run_tests() {
  local runner passed=0 failed=0 rc=0 out
  runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
  for t in $TESTS; do
    local name dll
    name=$(basename "$t"); name=${name%.*}
    dll=$(dirname "$t")/bin/Release/net48/$name.dll
    out=$(xvfb-run -a mono "$runner" "$dll" -noshadow 2>&1); echo "$out"
    local line; line=$(echo "$out" | grep -E "^=== TEST EXECUTION SUMMARY|Total: [0-9]+" | tail -1)
    local total f s
    total=$(echo "$line" | sed -n 's/.*Total: \([0-9]*\).*/\1/p'); f=$(echo "$line" | sed -n 's/.*Failed: \([0-9]*\).*/\1/p'); s=$(echo "$line" | sed -n 's/.*Skipped: \([0-9]*\).*/\1/p')
    if [ -z "$total" ]; then failed=$((failed + 1)); rc=1; continue; fi
    passed=$((passed + total - ${f:-0} - ${s:-0})); failed=$((failed + ${f:-0}))
  done
  [ "$failed" -eq 0 ] || rc=1
  echo "$passed passed, $failed failed"
  return $rc
}

build || { echo "0 passed, 1 failed"; exit 1; }
[ "${1:-}" = "test" ] || exit 0
# The licence service stand-in (refuses every call) at the URL of WelteLin_ObberenWeb_CalneroWebWPF.
dotnet build stubs/LicenceServer/LicenceServer.csproj -c Release -nologo -v q >/dev/null || { echo "0 passed, 1 failed"; exit 1; }
dotnet stubs/LicenceServer/bin/Release/net10.0/LicenceServer.dll --port 8090 & LICENCE_PID=$!
for i in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/8090) 2>/dev/null && break; sleep 0.1; done
# The SQL Server stand-in on a free port with a fresh data folder; each new database name gets the company schema.
SQL_DATA=$(mktemp -d); SQL_SCHEMA=004_NorreLioIntegration/Database/Company.sql
dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll --port 0 --data "$SQL_DATA" $([ -f $SQL_SCHEMA ] && echo --schema $SQL_SCHEMA) >"$SQL_DATA/log" & SQL_PID=$!
trap 'kill $SQL_PID $LICENCE_PID; rm -rf "$SQL_DATA"' EXIT
for i in $(seq 100); do NORRELIO_SQL_PORT=$(sed -n 's/^listening on 127.0.0.1:\([0-9]*\)$/\1/p' "$SQL_DATA/log"); [ -n "$NORRELIO_SQL_PORT" ] && break; sleep 0.1; done
export NORRELIO_SQL_PORT
run_tests
