#!/usr/bin/env bash
# Builds everything and runs the tests against a served copy of the program on a database of their own;
# starts what they need and stops it afterwards.
set -e
. "$(dirname "$0")/scripts/serve.sh"
install_missing
build
# Ports (PostgreSQL, HTTP, FastCGI) may be set in EBIO_TEST_PORTS to run beside another copy.
read -r PGPORT HTTPPORT FCGIPORT <<<"${EBIO_TEST_PORTS:-5434 8081 9001}"
RUN=$(mktemp -d /tmp/ebio-test.XXXXXX)
chmod 755 "$RUN"
cleanup() { stop_web "$RUN"; stop_pg "$RUN/pg"; rm -rf "$RUN"; }
trap cleanup EXIT
start_pg "$RUN/pg" $PGPORT
create_db $PGPORT ebio_test
DB="Host=127.0.0.1;Port=$PGPORT;Database=ebio_test;Username=postgres"
cp -r "$ROOT/web" "$RUN/web"
echo "$DB" >"$RUN/web/Settings.txt"
start_web "$RUN/web" $HTTPPORT $FCGIPORT "$RUN"
EBIO_URL=http://127.0.0.1:$HTTPPORT/ EBIO_DB="$DB" dotnet test "$ROOT/tests" -nologo "$@"
