#!/usr/bin/env bash
# Installs what the runs need, makes the test certificates, builds everything and runs all tests.
# Run as root from a clean checkout:  bash scripts/test.sh
set -uo pipefail
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive MONO_IOMAP=all
apt-get update -qq >/dev/null
# mono-devel brings the facade assemblies the VB tests' xunit needs under Mono.
apt-get install -y -qq --no-install-recommends mono-runtime mono-devel libmono-system-windows-forms4.0-cil \
  libmono-system-data4.0-cil libmono-sqlite4.0-cil xvfb xauth openssl gcc iproute2 ca-certificates >/dev/null || exit 1
bash scripts/certs.sh || exit 1
dotnet build DNC.sln -v q -nologo || exit 1

passed=0; failed=0
count() {  # adds a runner's "Passed: N" / "N passed" and "Failed: N" / "N failed" figures to the totals
  passed=$((passed + $(grep -oiE 'passed: +[0-9]+|[0-9]+ passed' "$1" | grep -oE '[0-9]+' | awk '{s += $1} END {print s + 0}')))
  failed=$((failed + $(grep -oiE 'failed: +[0-9]+|[0-9]+ failed' "$1" | grep -oE '[0-9]+' | awk '{s += $1} END {print s + 0}')))
}
# C#: the device library, the broker and its stand-ins, DHCP in network namespaces.
dotnet test tests/Services.Tests --no-build -nologo 2>&1 | tee /tmp/dnc-csharp-tests.log; csharp=${PIPESTATUS[0]}
count /tmp/dnc-csharp-tests.log
# Visual Basic: the WinForms program's screens under Mono and Xvfb.
(cd tests/DNC.Tests/bin/Debug/net48 && xvfb-run -a mono Tst.exe) 2>&1 | tee /tmp/dnc-vb-tests.log; vb=${PIPESTATUS[0]}
count /tmp/dnc-vb-tests.log
echo "$passed passed, $failed failed"
[ "$csharp" = 0 ] && [ "$vb" = 0 ]
