#!/usr/bin/env bash
# Builds the library and runs its tests against the SQL Server stand-in: starts a PostgreSQL cluster in
# a temporary folder (as the postgres user when run as root), loads the company database from db/,
# starts the stand-in, runs the tests, and stops both.
# "bash test.sh example <e-mail> <customer name>" runs the example program instead of the tests.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
pgport=55432            # the port in stubs/SqlServer/settings.json
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
tmp=$(mktemp -d)
as_pg() { if [ "$(id -u)" = 0 ]; then su postgres -s /bin/bash -c "$*"; else bash -c "$*"; fi; }
[ "$(id -u)" = 0 ] && chown postgres "$tmp"
standin=""
cleanup() {
  [ -n "$standin" ] && kill $standin 2>/dev/null || true
  as_pg "$pgbin/pg_ctl -D $tmp/data -m fast stop" >/dev/null 2>&1 || true
  rm -rf "$tmp"
}
trap cleanup EXIT
as_pg "$pgbin/initdb -D $tmp/data -A trust -U postgres" >/dev/null
as_pg "$pgbin/pg_ctl -D $tmp/data -o '-c listen_addresses=127.0.0.1 -p $pgport -k $tmp' -l $tmp/postgres.log -w start" >/dev/null
db/load.sh pritenex -h 127.0.0.1 -p "$pgport" -U postgres
dotnet build stubs/SqlServer/SqlServer.vbproj -v q -nologo | grep -E "error|Warn" || true
dotnet build stubs/LicenceService/LicenceService.vbproj -v q -nologo | grep -E "error|Warn" || true
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll &
standin=$!
dotnet stubs/LicenceService/bin/Debug/net10.0/LicenceServiceStandIn.dll 14331 &
standin="$standin $!"
for port in 14330 14331; do
  for _ in $(seq 50); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
if [ "${1:-}" = example ]; then
  shift
  dotnet build examples/PriteNex.Example/PriteNex.Example.vbproj -v q -nologo | grep -E " error " || true
  mono examples/PriteNex.Example/bin/Debug/net48/PriteNex.Example.exe "$@"
else
  dotnet test tests/PriteNex.Tests/PriteNex.Tests.vbproj
fi
