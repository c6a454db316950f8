#!/usr/bin/env bash
# Builds the whole suite and runs every test under Mono; the closing line reads "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build Suite.slnx -v q -nologo || exit 1
export SQLSTANDIN_PORT=${SQLSTANDIN_PORT:-14330}
data=$(mktemp -d)
mono stubs/SqlServer/bin/Debug/SqlServer.exe "$SQLSTANDIN_PORT" "$data" > "$data/server.log" 2>&1 &
spid=$!
mono stubs/SmsWebService/bin/SmsWebService.exe http://127.0.0.1:8731/ "$data/smswebservice.log" > "$data/smswebservice.out" 2>&1 &
wpid=$!
export SMSWEBSERVICE_LOG="$data/smswebservice.log"
trap 'kill $spid $wpid 2>/dev/null' EXIT
sleep 2
# The runner goes beside the tests, so that the programs under test find their files (Scripts\...) beside "the program".
cp ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.* tests/bin/Debug/
xvfb-run -a mono tests/bin/Debug/xunit.console.exe tests/bin/Debug/Tests.dll -noshadow -parallel none | tee "$data/tests.log"
summary=$(grep -E "Total: [0-9]+" "$data/tests.log" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary"); failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary"); skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
total=${total:-0}; failed=${failed:-1}; errors=${errors:-0}; skipped=${skipped:-0}
failed=$((failed + errors))
echo "$((total - failed - skipped)) passed, $failed failed"
[ "$failed" -eq 0 ]
