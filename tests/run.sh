#!/usr/bin/env bash
# Builds and runs the tests under an X display, with a throwaway PostgreSQL on 127.0.0.1:55432
# whose superuser is the current operating-system user; the server is stopped and removed at exit.
set -eu
cd "$(dirname "$0")/.."
pgbin=/usr/lib/postgresql/15/bin
data=$(mktemp -d)
as_postgres() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
[ "$(id -u)" = 0 ] && chown postgres "$data"
as_postgres "$pgbin/initdb" -A trust -E UTF8 --locale=C -U "$(id -un)" -D "$data/db" >/dev/null
as_postgres "$pgbin/pg_ctl" -D "$data/db" -l "$data/log" -w -o "-p 55432 -k $data -c listen_addresses=127.0.0.1" start >/dev/null
trap 'as_postgres "$pgbin/pg_ctl" -D "$data/db" -m fast -w stop >/dev/null; rm -rf "$data"' EXIT
PGPORT=55432 xvfb-run -a dotnet test tests
