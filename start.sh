#!/usr/bin/env bash
# Starts the program: PostgreSQL (database created on first start), the mono FastCGI server and nginx.
set -e
. "$(dirname "$0")/scripts/serve.sh"
install_missing
build
RUN=$ROOT/.run
stop_web "$RUN"
start_pg "$ROOT/.pgdata" 5433 || true
create_db 5433 ebio
start_web "$ROOT/web" 8080 9000 "$RUN"
echo "eBioServer is running at http://127.0.0.1:8080/"
