#!/usr/bin/env bash
# Builds everything and runs the tests under Mono. The tests begin behind the licence check: the
# runner's command line carries the code's own switch -licove (as a trait filter that excludes
# nothing). The licence refusal itself is tested through the example, without the switch.
set -uo pipefail
cd "$(dirname "$0")"
dotnet build devSip.slnx -nologo -v q || exit 1
MONO_IOMAP=all xvfb-run -a mono tests/bin/Debug/xunit.console.exe tests/bin/Debug/devSip.Tests.dll \
  -appdomains denied -notrait "licence=-licove" "$@" | tee /tmp/devSip-tests.log
rc=${PIPESTATUS[0]}
sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/p' /tmp/devSip-tests.log |
  awk '{ printf "tests: %d passed, %d failed, %d skipped\n", $1-$2-$3-$4, $2+$3, $4 }'
exit $rc
