#!/usr/bin/env bash
# Starts the SQL Server stand-in (stubs/SqlServer) with the schema and the example rows on
# 127.0.0.1:14330, unless it runs already, then the example host on a variant. The stand-in keeps
# running for the next start, so saved changes show again; `pkill -f SqlServer.exe` stops it.
# Usage: scripts/start.sh [Kommunikationnr KommunikationAuspraegungnr]   (default: 1 1)
set -eu
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
log="${TMPDIR:-/tmp}/KommAuspraegung_sqlserver.log"
if ! (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then
  nohup mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 "${TMPDIR:-/tmp}/KommAuspraegung_example.db" \
    src/db/Schema.sql example/Beispieldaten.sql >"$log" 2>&1 &
  server=$!
  until grep -q listening "$log"; do kill -0 $server || { cat "$log"; exit 1; }; sleep 0.2; done
fi
mono example/bin/Debug/net48/KommAuspraegung.Example.exe "${1:-1}" "${2:-1}"
