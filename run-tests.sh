#!/usr/bin/env bash
# Builds everything and runs the tests. First installs (Debian packages) and starts what the tests
# need, all on loopback: PostgreSQL with the SQL Server stand-in in front of it, Firebird 3 and
# unixODBC with the SQLite driver.
set -euo pipefail
cd "$(dirname "$0")"
export DEBIAN_FRONTEND=noninteractive
missing=""
for package in postgresql firebird3.0-server unixodbc libsqliteodbc; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then apt-get update -qq && apt-get install -y -qq $missing >/dev/null; fi

# PostgreSQL, with the role and database the tests log in with
pgversion=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_conftool "$pgversion" main set listen_addresses localhost
pg_ctlcluster "$pgversion" main status >/dev/null 2>&1 || pg_ctlcluster "$pgversion" main start
psql_admin() { su postgres -c "psql -v ON_ERROR_STOP=1 -qtAc \"$1\""; }
[ "$(psql_admin "SELECT 1 FROM pg_roles WHERE rolname = 'selvirex'")" = 1 ] || psql_admin "CREATE ROLE selvirex LOGIN PASSWORD 'selvirex'"
for database in selvirex selvirex_other; do
  [ "$(psql_admin "SELECT 1 FROM pg_database WHERE datname = '$database'")" = 1 ] || psql_admin "CREATE DATABASE $database OWNER selvirex"
done

# Firebird 3 on loopback; the tests create their databases in a folder its user can write
sed -i 's/^#\?RemoteBindAddress =.*$/RemoteBindAddress = localhost/' /etc/firebird/3.0/firebird.conf
mkdir -p /run/firebird3.0 /tmp/selvirex-firebird
chown firebird:firebird /run/firebird3.0 /tmp/selvirex-firebird
pgrep -x fbguard >/dev/null || su firebird -s /bin/sh -c "/usr/sbin/fbguard -daemon -forever"
set -a; . /etc/firebird/3.0/SYSDBA.password; set +a

# unixODBC: the tests write their DSN into this file
mkdir -p /tmp/selvirex-odbc
export ODBCINI=/tmp/selvirex-odbc/odbc.ini

dotnet build SelviRex.Modules.Database.sln

# The SQL Server stand-in, on port 14330
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll 14330 127.0.0.1 5432 > /tmp/sqlserver-standin.log 2>&1 &
standin=$!
trap 'kill $standin 2>/dev/null || true' EXIT
for port in 14330 3050; do
  for attempt in $(seq 50); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done

dotnet test SelviRex.Modules.Database.sln --no-build
