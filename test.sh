#!/usr/bin/env bash
# Installs what the project needs, starts PostgreSQL, creates the wawi database, builds
# everything and runs all tests, with the SQL Server stand-in serving TDS on 127.0.0.1:1433.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
    apt-get update && apt-get install -y mono-devel xvfb xauth
fi
# A server killed with the previous session can linger as a zombie that its lock files still name:
# the cluster then counts as running, and a new server refuses to start. Clear them and start one.
if ! pg_isready -q; then
    rm -f /var/lib/postgresql/15/main/postmaster.pid /var/run/postgresql/.s.PGSQL.5432.lock
    pg_ctlcluster 15 main start
fi
su postgres -c "psql -qc \"ALTER USER postgres PASSWORD 'postgres'\""
su postgres -c "dropdb --if-exists --force wawi && createdb wawi"
dotnet build Backend.slnx
stand_in="dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 001_wawibasis2013/src/bin/Debug/net10.0/wawi_basis_2013.dll 004_wawiextern2013/src/bin/Debug/net10.0/wawi_extern_2013.dll"
$stand_in wawi.sql tests/browser_objects.sql
$stand_in </dev/null &
trap "kill $!" EXIT
for i in $(seq 30); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 1; done
# -noreset: an Xvfb that resets when a test host leaves refuses the next one for a moment.
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test Backend.slnx --no-build
