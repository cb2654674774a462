#!/usr/bin/env bash
# Installs (Debian packages) and starts what the tests and the example need, all on loopback:
# PostgreSQL (behind the SQL Server stand-in) with role and databases selvirex, Firebird 3, and
# unixODBC with the SQLite3 driver. Source it to keep ISC_USER, ISC_PASSWORD and ODBCINI.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
missing=""
for package in postgresql firebird3.0-server unixodbc libsqliteodbc; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then apt-get update -qq && apt-get install -y -qq $missing >/dev/null; fi

# PostgreSQL, with the role and database the tests log in with
pgversion=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_conftool "$pgversion" main set listen_addresses localhost
if ! (echo > /dev/tcp/127.0.0.1/5432) 2>/dev/null; then
  # a server that was killed leaves its pid file behind
  rm -f "/var/lib/postgresql/$pgversion/main/postmaster.pid"
  pg_ctlcluster "$pgversion" main start
fi
psql_admin() { su postgres -c "psql -v ON_ERROR_STOP=1 -qtAc \"$1\""; }
[ "$(psql_admin "SELECT 1 FROM pg_roles WHERE rolname = 'selvirex'")" = 1 ] || psql_admin "CREATE ROLE selvirex LOGIN PASSWORD 'selvirex'"
for database in selvirex selvirex_other; do
  [ "$(psql_admin "SELECT 1 FROM pg_database WHERE datname = '$database'")" = 1 ] || psql_admin "CREATE DATABASE $database OWNER selvirex"
done

# Firebird 3 on loopback; the tests create their databases in a folder its user can write
sed -i 's/^#\?RemoteBindAddress =.*$/RemoteBindAddress = localhost/' /etc/firebird/3.0/firebird.conf
mkdir -p /run/firebird3.0 /tmp/selvirex-firebird
chown firebird:firebird /run/firebird3.0 /tmp/selvirex-firebird
if ! (echo > /dev/tcp/127.0.0.1/3050) 2>/dev/null; then
  pkill -x fbguard && for attempt in $(seq 25); do pgrep -x fbguard >/dev/null || break; sleep 0.2; done
  su firebird -s /bin/sh -c "/usr/sbin/fbguard -daemon -forever"
fi
set -a; . /etc/firebird/3.0/SYSDBA.password; set +a
for attempt in $(seq 50); do (echo > /dev/tcp/127.0.0.1/3050) 2>/dev/null && break; sleep 0.2; done

# unixODBC: the tests write their DSN into this file
mkdir -p /tmp/selvirex-odbc
export ODBCINI=/tmp/selvirex-odbc/odbc.ini
