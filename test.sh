#!/usr/bin/env bash
# Builds the solution, starts PostgreSQL and the stand-in servers when they are not running, runs
# every test under Mono and prints "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")"
unset LC_ALL
export MONO_IOMAP=all LANG=de_DE.UTF-8 SHOPGATEWAY_PORT=${SHOPGATEWAY_PORT:-8089} FTP_PORT=${FTP_PORT:-2121}
dotnet build Shopware.slnx -nologo -v q
bash stubs/start-servers.sh
log=$(mktemp)
set +e
xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/Tests.dll -noshadow 2>&1 | tee "$log"
set -e
summary=$(grep -E 'Total: [0-9]+' "$log" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
failed=$(( $(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary") + $(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary") ))
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
echo "$((total - failed - skipped)) passed, $failed failed"
[ -n "$summary" ] && [ "$failed" -eq 0 ]
