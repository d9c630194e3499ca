#!/usr/bin/env bash
# Installs what the runs need, makes the test certificates, builds everything and runs all tests.
# Run as root from a clean checkout:  bash scripts/test.sh
set -uo pipefail
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive MONO_IOMAP=all
apt-get update -qq >/dev/null
apt-get install -y -qq --no-install-recommends mono-runtime libmono-system-windows-forms4.0-cil \
  libmono-system-data4.0-cil libmono-sqlite4.0-cil xvfb xauth openssl gcc iproute2 ca-certificates >/dev/null || exit 1
bash scripts/certs.sh || exit 1
dotnet build DNC.sln -v q -nologo || exit 1

passed=0; failed=0
count() {  # adds a runner's "Passed: N" and "Failed: N" figures to the totals
  passed=$((passed + $(grep -oE 'Passed: +[0-9]+' "$1" | awk '{s += $2} END {print s + 0}')))
  failed=$((failed + $(grep -oE 'Failed: +[0-9]+' "$1" | awk '{s += $2} END {print s + 0}')))
}
dotnet test tests/Services.Tests --no-build -nologo 2>&1 | tee /tmp/dnc-csharp-tests.log; status=${PIPESTATUS[0]}
count /tmp/dnc-csharp-tests.log
echo "$passed passed, $failed failed"
exit $status
