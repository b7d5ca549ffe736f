#!/bin/bash
# Starts a PostgreSQL cluster of this machine in DIR, on PORT at localhost, and prints its
# connection string. A new cluster gets the SQL files named after PORT (schema, example data).
# usage: tools/pgcluster.sh DIR PORT [file.sql ...]    stop: tools/pgcluster.sh --stop DIR
set -e
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
RUN=""
if [ "$(id -u)" = 0 ]; then RUN="runuser -u postgres --"; fi
if [ "$1" = --stop ]; then
  $RUN "$PGBIN/pg_ctl" -D "$2" -m fast stop >/dev/null 2>&1 || true
  exit 0
fi
DIR=$1; PORT=$2; shift 2
NEW=""
if [ ! -f "$DIR/PG_VERSION" ]; then
  mkdir -p "$DIR"
  if [ -n "$RUN" ]; then chown postgres "$DIR"; fi
  $RUN "$PGBIN/initdb" -D "$DIR" -A trust -U postgres >/dev/null
  NEW=1
fi
if ! $RUN "$PGBIN/pg_ctl" -D "$DIR" status >/dev/null 2>&1; then
  $RUN "$PGBIN/pg_ctl" -D "$DIR" -l "$DIR/server.log" -o "-p $PORT -k $DIR -c listen_addresses=localhost" -w start >/dev/null
fi
if [ -n "$NEW" ]; then
  for f in "$@"; do "$PGBIN/psql" -q -X -v ON_ERROR_STOP=1 -h localhost -p "$PORT" -U postgres -d postgres -f "$f" >/dev/null; done
fi
echo "Host=localhost;Port=$PORT;Username=postgres;Database=postgres;Pooling=false"
