#!/usr/bin/env bash
# Builds the whole solution, starts what the tests need, runs every test project and stops
# what it started. Ends with one line: "tests: N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"

dotnet build BackEnd.slnx -nologo -v quiet -clp:ErrorsOnly || exit 1

# The stand-in server (stubs/Server) on free ports; it writes the proxy variables to $stubs/env,
# which only `dotnet test` gets. It is stopped on the way out, whatever the way.
stubs=$(mktemp -d)
dotnet stubs/Server/bin/Debug/net10.0/Stubs.Server.dll --state "$stubs" >"$stubs/server.log" 2>&1 &
stubs_pid=$!
trap 'kill "$stubs_pid" ${moto_pid:-} 2>/dev/null; wait "$stubs_pid" ${moto_pid:-} 2>/dev/null; rm -rf "$stubs"' EXIT
trap 'exit 130' INT TERM
for _ in $(seq 150); do
    [ -s "$stubs/env" ] || ! kill -0 "$stubs_pid" 2>/dev/null && break
    sleep 0.2
done
if [ ! -s "$stubs/env" ]; then
    cat "$stubs/server.log"
    echo "The stand-in server did not start."
    exit 1
fi

# S3: the moto server (stubs/moto.sh) on a free port, its address in $stubs/env as S3_ENDPOINT.
bash stubs/moto.sh "$stubs" >"$stubs/moto.log" 2>&1 &
moto_pid=$!
for _ in $(seq 150); do
    grep -q '^S3_ENDPOINT=' "$stubs/env" && curl -sf --cacert "$stubs/s3.pem" -o /dev/null \
        "https://$(sed -n 's/^S3_ENDPOINT=//p' "$stubs/env")/" && break
    kill -0 "$moto_pid" 2>/dev/null || break
    sleep 0.2
done
if ! kill -0 "$moto_pid" 2>/dev/null; then
    cat "$stubs/moto.log"
    echo "The S3 stand-in (moto) did not start."
    exit 1
fi

# --- PostgreSQL 15 for the database tests (Belvevan.Tests' PGClientTests) ---
# A throwaway cluster in a temporary folder, on a free port of 127.0.0.1 (run as the postgres user
# when this script runs as root), with a test role and database; the tests read PG_TEST_*. It is
# stopped and removed on exit (any EXIT trap set before this block still runs).
pg_bin=/usr/lib/postgresql/15/bin
pg_dir=$(mktemp -d)
pg_as=()
if [ "$(id -u)" = 0 ]; then chown postgres "$pg_dir"; pg_as=(runuser -u postgres --); fi
pg_stop() { "${pg_as[@]}" "$pg_bin/pg_ctl" -D "$pg_dir/data" -m fast stop >/dev/null 2>&1; rm -rf "$pg_dir"; }
eval "set -- $(trap -p EXIT)"
trap "pg_stop; ${3:-}" EXIT
export PG_TEST_HOST=127.0.0.1 PG_TEST_USER=belvevan_test PG_TEST_PASSWORD=belvevan_test PG_TEST_DB=belvevan_test
export PG_TEST_PORT=$(python3 -c 'import socket; s=socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
echo postgres > "$pg_dir/pw"
"${pg_as[@]}" "$pg_bin/initdb" -D "$pg_dir/data" -U postgres --pwfile="$pg_dir/pw" --auth-local=trust \
    --auth-host=scram-sha-256 >/dev/null || exit 1
"${pg_as[@]}" "$pg_bin/pg_ctl" -D "$pg_dir/data" -l "$pg_dir/log" -w start \
    -o "-p $PG_TEST_PORT -k $pg_dir -c listen_addresses=127.0.0.1 -c fsync=off" >/dev/null || exit 1
"$pg_bin/psql" -h "$pg_dir" -p "$PG_TEST_PORT" -U postgres -q -v ON_ERROR_STOP=1 \
    -c "CREATE ROLE $PG_TEST_USER LOGIN PASSWORD '$PG_TEST_PASSWORD'" \
    -c "CREATE DATABASE $PG_TEST_DB OWNER $PG_TEST_USER" || exit 1
# --- end PostgreSQL ---

log=$(mktemp)
(set -a; . "$stubs/env"; exec dotnet test BackEnd.slnx --no-build -nologo) 2>&1 | tee "$log"
status=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
failed=$(grep -oE 'Failed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
rm -f "$log"
echo "tests: $passed passed, $failed failed"
exit "$status"
