#!/bin/bash
# Installs what is missing (Debian), starts PostgreSQL with the floor-code table, builds and runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1 MONO_IOMAP=all DEBIAN_FRONTEND=noninteractive
need=$(for p in mono-complete postgresql odbc-postgresql unixodbc; do dpkg -s $p >/dev/null 2>&1 || echo $p; done)
if [ -n "$need" ]; then apt-get update -q && apt-get install -y -q $need; fi
v=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$v main" || pg_createcluster $v main
pg_ctlcluster $v main status >/dev/null || pg_ctlcluster $v main start
pg() { (cd / && runuser -u postgres -- psql -qtA -v ON_ERROR_STOP=1 -c "$1"); }
[ "$(pg "SELECT 1 FROM pg_roles WHERE rolname='weldeza'")" = 1 ] || pg "CREATE ROLE weldeza LOGIN PASSWORD 'weldeza'"
[ "$(pg "SELECT 1 FROM pg_database WHERE datname='weldeza'")" = 1 ] || pg "CREATE DATABASE weldeza OWNER weldeza"
PGPASSWORD=weldeza psql -h 127.0.0.1 -U weldeza -d weldeza -q -v ON_ERROR_STOP=1 -f src/BIGCAFM_FM_GESCHOSS_CODES.sql
dotnet build tests/CBoxTests.vbproj -c Release -v q -nologo --disable-build-servers -clp:ErrorsOnly
nuget=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
rc=0; mono "$nuget/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/Release/net48/CBoxTests.dll -parallel none -xml tests/bin/results.xml || rc=$?
python3 -c "import re,sys; a=re.search(r'<assembly [^>]*', open(sys.argv[1]).read()).group(0); n=lambda k: int(re.search(k+r'=\"(\d+)', a).group(1)); print(n('passed'), 'passed,', n('failed') + n('errors'), 'failed')" tests/bin/results.xml
exit $rc
