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

# PostgreSQL: a cluster of the tests' own on port 15432, apart from any server the machine runs
pgbin=/usr/lib/postgresql/$(ls /usr/lib/postgresql | sort -n | tail -1)/bin
pgdata=/tmp/selvirex-postgresql
if [ ! -f "$pgdata/PG_VERSION" ]; then
  mkdir -p "$pgdata" && chown postgres:postgres "$pgdata"
  su postgres -c "$pgbin/initdb -D $pgdata -U postgres --auth-local=trust --auth-host=scram-sha-256" >/dev/null
  printf "listen_addresses = '127.0.0.1'\nport = 15432\nunix_socket_directories = '%s'\n" "$pgdata" >> "$pgdata/postgresql.conf"
fi
if ! (echo > /dev/tcp/127.0.0.1/15432) 2>/dev/null; then
  # a server that was killed leaves its pid and socket lock files behind
  rm -f "$pgdata/postmaster.pid" "$pgdata"/.s.PGSQL.*
  su postgres -c "$pgbin/pg_ctl start -w -D $pgdata -l $pgdata/server.log" >/dev/null
fi
psql_admin() { su postgres -c "psql -h $pgdata -p 15432 -v ON_ERROR_STOP=1 -qtAc \"$1\""; }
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
