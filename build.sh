#!/usr/bin/env bash
# Builds every part (UAC.sln), and with "test" runs every test under Mono (and Xvfb for forms).
# Usage: bash build.sh [test]
set -euo pipefail
cd "$(dirname "$0")"
dotnet build UAC.sln -nologo -v q -clp:ErrorsOnly
gcc -shared -fPIC -O2 -o stubs/shell32/libshell32.so stubs/shell32/shell32.c -ldl
if [ "${1:-}" = "test" ]; then
  source stubs/env.sh
  runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
  set +e
  xvfb-run -a mono "$runner" tests/bin/Debug/Tests.dll -noshadow -parallel none | tee tests/bin/run.log
  rc=${PIPESTATUS[0]}
  set -e
  sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' tests/bin/run.log |
    { read -r t e f s && echo "$((t - e - f - s)) passed, $((e + f)) failed, $s skipped"; }
  exit "$rc"
fi
