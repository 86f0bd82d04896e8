#!/usr/bin/env bash
# Builds both programs and the tests, then runs all tests under Mono, with the programs' settings
# (Mono's registry) in a throwaway HOME. Needs an X display; without DISPLAY it uses xvfb-run.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Tests/Tests.vbproj -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
run=(mono "$runner" Tests/bin/Debug/net48/Tests.dll -noshadow "$@")
[ -n "${DISPLAY:-}" ] || run=(xvfb-run -a -s "-screen 0 1280x1024x24" "${run[@]}")
out=$(mktemp)
set +e
HOME="$(mktemp -d)" "${run[@]}" 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
set -e
sum=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' "$out" | tail -1 | tr -dc '0-9 ' | xargs)
if [ -n "$sum" ]; then
  set -- $sum
  echo "$(($1 - $2 - $3)) passed, $(($2 + $3)) failed"
fi
exit "$rc"
