#!/usr/bin/env bash
# Starts the SQL Server stand-in (stubs/SqlServer) with the schema and the example rows on
# 127.0.0.1:14330, then the example host on a variant; the stand-in stops with the example.
# The database file stays between starts, so saved changes show again.
# Usage: scripts/start.sh [Kommunikationnr KommunikationAuspraegungnr]   (default: 1 1)
set -eu
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
db="${TMPDIR:-/tmp}/KommAuspraegung_example.db"
log="${TMPDIR:-/tmp}/KommAuspraegung_sqlserver.log"
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 "$db" src/db/Schema.sql example/Beispieldaten.sql >"$log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null' EXIT
until grep -q listening "$log"; do kill -0 $server || { cat "$log"; exit 1; }; sleep 0.2; done
mono example/bin/Debug/net48/KommAuspraegung.Example.exe "${1:-1}" "${2:-1}"
