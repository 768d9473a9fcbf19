#!/usr/bin/env bash
# Builds the whole solution and runs every test under Mono; starts its own Xvfb when DISPLAY is unset,
# and the SQL Server and printer stand-ins (stubs/sqlserver, stubs/printer) for the time of the run.
cd "$(dirname "$0")/.."
export VSTEST_CONNECTION_TIMEOUT=30 MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  exec xvfb-run -a -s "-screen 0 1280x1024x24" "$0" "$@"
fi
. stubs/sqlserver/server.sh start
. stubs/printer/printer.sh start
dotnet test TORDATRA.sln "$@"
rc=$?
. stubs/printer/printer.sh stop
. stubs/sqlserver/server.sh stop
exit $rc
