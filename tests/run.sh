#!/usr/bin/env bash
# Builds the whole solution and runs every test assembly under Mono (and Xvfb, for the windows),
# then prints one closing line: "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build SafePSTBackup.sln -nologo -v q -clp:ErrorsOnly || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
passed=0; failed=0; status=0
for dll in tests/JaldaRel.Tests/bin/Debug/net48/JaldaRel.Tests.dll tests/SafePSTBackup.Tests/bin/Debug/net48/SafePSTBackup.Tests.dll; do
  [ -f "$dll" ] || continue
  out=$(cd "$(dirname "$dll")" && xvfb-run -a mono "$runner" "$(basename "$dll")" -noshadow 2>&1) || status=1
  printf '%s\n' "$out"
  summary=$(printf '%s\n' "$out" | grep -E 'Total: [0-9]+' | tail -1)
  total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary"); fails=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
  errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
  passed=$((passed + ${total:-0} - ${fails:-0} - ${errors:-0})); failed=$((failed + ${fails:-0} + ${errors:-0}))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$status" -eq 0 ]
