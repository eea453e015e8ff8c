#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, and runs the tests under Mono. The tests open the
# real window: DISPLAY must name an X server with a window manager (see the README).
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/WindowsApplication1.Tests.vbproj -nologo -v q || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
log=$(mktemp)
MONO_IOMAP=all mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/bin/Debug/net48/WindowsApplication1.Tests.dll -parallel none -noshadow 2>&1 |
    grep -v '^SendMessage (' | tee "$log"
read -r total errors failed skipped < <(sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log")
rm -f "$log"
[ -n "${total:-}" ] || { echo "0 passed, 1 failed"; exit 1; }
echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed"
[ "$((errors + failed))" -eq 0 ] && [ "$total" -gt 0 ]
