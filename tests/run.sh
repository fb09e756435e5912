#!/usr/bin/env bash
# Builds JalveVan and its tests, starts a PostgreSQL of its own (run as root: initdb runs as the
# user postgres), loads the schema, runs all tests under Mono and stops the database again.
set -eu
cd "$(dirname "$0")/.."
dotnet build tests/Tests.vbproj
pg=/usr/lib/postgresql/15/bin
db=$(mktemp -d)
chown postgres "$db"
su postgres -c "$pg/initdb -D $db/data -A trust -U postgres" >/dev/null
su postgres -c "$pg/pg_ctl -D $db/data -o \"-k $db -c listen_addresses=''\" -l $db/log -w start" >/dev/null
trap 'su postgres -c "$pg/pg_ctl -D $db/data -m fast stop" >/dev/null; rm -rf "$db"' EXIT
psql -h "$db" -U postgres -q -c "CREATE DATABASE edoka"
psql -h "$db" -U postgres -d edoka -q -v ON_ERROR_STOP=1 -f src/Database.sql
export JALVEVAN_TEST_DB="Host=$db;Username=postgres;Database=edoka;Search Path=dbo"
export LANG=de_CH.UTF-8 MONO_IOMAP=all
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
    tests/bin/Debug/net48/JalveVan.Tests.dll -noappdomain -parallel none | tee "$db/result"
summary=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$db/result" | tail -1)
read -r total errors failed skipped <<<"$(echo "$summary" | tr -dc '0-9 ' | tr -s ' ')"
echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"
[ "$((errors + failed))" = 0 ] && [ "$total" -gt 0 ]
