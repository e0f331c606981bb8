#!/usr/bin/env bash
# Starts the console (UniversalConsole.exe) under Mono, in Xvfb when there is no display; the
# arguments are passed on. Run `bash build.sh` first.
set -euo pipefail
source "$(dirname "$0")/stubs/env.sh"
if [ -n "${DISPLAY:-}" ]; then
  exec mono "$UAC_BIN/UniversalConsole.exe" "$@"
fi
exec xvfb-run -a mono "$UAC_BIN/UniversalConsole.exe" "$@"
