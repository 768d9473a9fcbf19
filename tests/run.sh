#!/usr/bin/env bash
# Builds the whole solution and runs every test under Mono; starts its own Xvfb when DISPLAY is unset.
cd "$(dirname "$0")/.."
export VSTEST_CONNECTION_TIMEOUT=30 MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  exec xvfb-run -a -s "-screen 0 1280x1024x24" "$0" "$@"
fi
dotnet test TORDATRA.sln "$@"
