#!/bin/bash
# Starts the example host on a request, with what it needs: builds it, brings up the example
# PostgreSQL cluster (schema and example data loaded when it is new) and calls the screen.
# usage: host/start.sh [--fresh] OMClass Function request.xml [control event | purpose] [--schema F] [--caption F] [--override]
# --fresh drops the example database first, so it starts again from the example data.
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
PGDIR=${WELNONO_PGDIR:-/tmp/welnono-example-pg}
if [ "$1" = --fresh ]; then "$ROOT/tools/pgcluster.sh" --stop "$PGDIR"; rm -rf "$PGDIR"; shift; fi
dotnet build "$ROOT/host/CashierHost.vbproj" -nologo -v q >/dev/null
export WELNONO_CNSTR=$("$ROOT/tools/pgcluster.sh" "$PGDIR" "${WELNONO_PORT:-55432}" "$ROOT/src/db/schema.sql" "$ROOT/host/example-data.sql")
export MONO_IOMAP=all
exec mono "$ROOT/host/bin/Debug/net48/CashierHost.exe" "$@"
