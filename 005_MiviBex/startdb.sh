#!/usr/bin/env bash
# Starts PostgreSQL (Debian's package, installed if missing) with the role and database of part 005's
# connection string (ArcHydroTools.xml, MiviBex/ConnectionString) and loads the schema scripts of
# part 005 (deposition tables) and part 003 (ID counters). Run as root: bash 005_MiviBex/startdb.sh
set -euo pipefail
cd "$(dirname "$0")/.."
if [ -z "$(pg_lsclusters -h 2>/dev/null)" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y --no-install-recommends postgresql
fi
read -r ver name _ < <(pg_lsclusters -h | head -n 1)
if ! pg_ctlcluster "$ver" "$name" start 2>/dev/null && ! pg_ctlcluster "$ver" "$name" status >/dev/null 2>&1; then
  # A server that was killed leaves its socket lock file; while its process id is still taken the new
  # server refuses to start, so the lock goes and the start is tried again.
  rm -f /var/run/postgresql/.s.PGSQL.*.lock
  pg_ctlcluster "$ver" "$name" start
fi
for i in $(seq 30); do runuser -u postgres -- psql -qtAc "SELECT 1" >/dev/null 2>&1 && break; sleep 1; done
runuser -u postgres -- psql -qtAc "SELECT 1 FROM pg_roles WHERE rolname='mivibex'" | grep -q 1 ||
  runuser -u postgres -- psql -qc "CREATE ROLE mivibex LOGIN PASSWORD 'mivibex'"
runuser -u postgres -- psql -qtAc "SELECT 1 FROM pg_database WHERE datname='mivibex'" | grep -q 1 ||
  runuser -u postgres -- psql -qc "CREATE DATABASE mivibex OWNER mivibex"
for f in 005_MiviBex/src/MiviBex.sql 003_ApUniqueIDMgr/src/ApUniqueID.sql; do
  PGPASSWORD=mivibex psql -h localhost -U mivibex -d mivibex -q -v ON_ERROR_STOP=1 -f "$f" 2>&1 | grep -v NOTICE || true
done
echo "PostgreSQL is up: Host=localhost;Database=mivibex;Username=mivibex"
