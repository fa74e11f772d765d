#!/usr/bin/env bash
# Builds what compiles and runs the tests under Mono.
#   ./build.sh          build
#   ./build.sh test     build, start the stand-ins, run every test project, print "N passed, N failed"
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

PROJECTS="src/NorreLio.Classes/NorreLioClasses.vbproj src/NorreLio.Integration/NorreLio.Integration.csproj src/NorreLio.Services/NorreLio.Services.csproj src/ObberenTest/ObberenTest.csproj"
TESTS="tests/NorreLio.Classes.Tests/NorreLio.Classes.Tests.vbproj tests/NorreLio.Integration.Tests/NorreLio.Integration.Tests.csproj tests/NorreLio.Services.Tests/NorreLio.Services.Tests.csproj"

build() {
  dotnet build stubs/SqlServer/SqlServer.csproj -c Release -nologo -v q >/dev/null || return 1
  for p in $PROJECTS $TESTS; do
    dotnet build "$p" -c Release -nologo -v q || return 1
  done
}

# Runs one test assembly; under Mono the runner may hang unloading an application domain that
# used WinForms after its tests have finished, so it is stopped a minute after "Finished:".
run_assembly() {
  local log=$1.log waited=0
  xvfb-run -a mono "$RUNNER" "$1" -noshadow -diagnostics >"$log" 2>&1 & local pid=$!
  while kill -0 $pid 2>/dev/null; do
    sleep 1
    grep -q "^  Finished:" "$log" && waited=$((waited + 1))
    [ $waited -gt 60 ] && { pkill -P $pid; kill $pid; pkill -f "xunit.console.exe $1"; } 2>/dev/null
  done
  cat "$log"
}

run_tests() {
  local passed=0 failed=0 rc=0 out
  RUNNER=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
  for t in $TESTS; do
    local name dll total f
    name=$(basename "$t"); name=${name%.*}
    dll=$(dirname "$t")/bin/Release/net48/$name.dll
    out=$(run_assembly "$dll"); echo "$out"
    total=$(echo "$out" | sed -n 's/.*(found \([0-9]*\) test cases).*/\1/p')
    f=$(echo "$out" | grep -c "\[FAIL\]")
    if [ -z "$total" ] || ! echo "$out" | grep -q "^  Finished:"; then failed=$((failed + 1)); rc=1; continue; fi
    passed=$((passed + total - f)); failed=$((failed + f))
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
SQL_DATA=$(mktemp -d); SQL_SCHEMA=src/NorreLio.Integration/Database/Company.sql
dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll --port 0 --data "$SQL_DATA" $([ -f $SQL_SCHEMA ] && echo --schema $SQL_SCHEMA) >"$SQL_DATA/log" & SQL_PID=$!
trap 'kill $SQL_PID $LICENCE_PID; rm -rf "$SQL_DATA"' EXIT
for i in $(seq 100); do NORRELIO_SQL_PORT=$(sed -n 's/^listening on 127.0.0.1:\([0-9]*\)$/\1/p' "$SQL_DATA/log"); [ -n "$NORRELIO_SQL_PORT" ] && break; sleep 0.1; done
export NORRELIO_SQL_PORT
run_tests
