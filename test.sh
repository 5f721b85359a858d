#!/usr/bin/env bash
# Builds the program, its stand-ins (stubs/) and the tests, then runs the tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build AlneLor.sln -nologo -v q
bin=tests/AlneLor.Tests/bin/Debug/net48
# The runner runs from beside AlneLor.exe, so that the program's own folder (Application.StartupPath) is that one.
cp "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/* "$bin/"
out=$(mktemp)
set +e
(cd "$bin" && MONO_IOMAP=all xvfb-run -a mono xunit.console.exe AlneLor.Tests.dll -parallel none -noappdomain) 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
set -e
line=$(grep -E "Total: [0-9]+" "$out" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line"); failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line"); skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
echo "$((total - failed - errors - skipped)) passed, $((failed + errors)) failed, $skipped skipped"
rm -f "$out"
[ "$rc" -eq 0 ] && [ "${total:-0}" -gt 0 ]
