#!/usr/bin/env bash
# Builds the whole solution and runs every test under Mono; starts its own Xvfb when DISPLAY is unset,
# and the SQL Server stand-in (stubs/sqlserver) for the time of the run.
cd "$(dirname "$0")/.."
export VSTEST_CONNECTION_TIMEOUT=30 MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  exec xvfb-run -a -s "-screen 0 1280x1024x24" "$0" "$@"
fi
. stubs/sqlserver/server.sh start
dotnet test TORDATRA.sln "$@"
rc=$?
. stubs/sqlserver/server.sh stop
exit $rc
