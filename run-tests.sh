#!/bin/bash
# Builds and runs the tests under Mono against a throwaway PostgreSQL cluster with the schema loaded.
set -e
cd "$(dirname "$0")"
PGDIR=$(mktemp -d /tmp/welnono-test-pg.XXXXXX)
trap 'tools/pgcluster.sh --stop "$PGDIR"; rm -rf "$PGDIR"' EXIT
export WELNONO_CNSTR=$(tools/pgcluster.sh "$PGDIR" "${WELNONO_TEST_PORT:-55433}" src/db/schema.sql)
export MONO_IOMAP=all
dotnet test tests/WELNONOCASHIERS.Tests.vbproj "$@"
