#!/bin/bash
# Starts what the program needs beside the web host: PostgreSQL with the database loaded from
# 001_Symera/Database/schema.sql (made anew with --fresh, or when it does not exist yet), the SQL
# Server stand-in, the SMTP stand-in and the licence server stand-in.
# Used by scripts/test.sh (with --fresh) and scripts/start.sh, after they build the solution.
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
RUN=/tmp/symera-run
mkdir -p "$RUN"
for pidfile in "$RUN"/*.pid; do [ -e "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true; rm -f "$pidfile"; done

pg_ctlcluster 15 main start >/dev/null 2>&1 || true
until pg_isready -q -h 127.0.0.1; do sleep 0.5; done
if [ "$1" = --fresh ] || ! su postgres -c "psql -lqt" | cut -d'|' -f1 | grep -qw symera; then
    su postgres -c "psql -q" <<'SQL'
DROP DATABASE IF EXISTS symera WITH (FORCE);
DROP ROLE IF EXISTS symera;
CREATE ROLE symera LOGIN PASSWORD 'symera';
CREATE DATABASE symera OWNER symera;
SQL
    PGPASSWORD=symera psql -q -h 127.0.0.1 -U symera -d symera -v ON_ERROR_STOP=1 -f "$ROOT/001_Symera/Database/schema.sql" >/dev/null
fi

start() { local name=$1; shift; nohup "$@" >"$RUN/$name.log" 2>&1 & echo $! >"$RUN/$name.pid"; }
start tds dotnet "$ROOT/stubs/TdsServer/bin/Debug/net10.0/TdsServer.dll" 14330 \
    "Host=127.0.0.1;Database=symera;Username=symera;Password=symera"
rm -rf "$RUN/mail"
start smtp python3 -W ignore "$ROOT/stubs/smtp_server.py" 2525 "$RUN/mail"
start licence python3 "$ROOT/stubs/licence_server.py" 8089
for port in 14330 2525 8089; do
    for i in $(seq 100); do (echo >/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
