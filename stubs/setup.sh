#!/usr/bin/env bash
# Sets up the stand-in for the back-office database and the registry entries of its
# installation, for a run and for CI (run as root; running it again is harmless):
# PostgreSQL on 127.0.0.1:5432 with database "pcmarket" (role sa / password Stub-sa-1, and a
# trusted role of the OS user for Trusted_Connection=yes), schema.sql and data.sql loaded, the
# "SQL Server" ODBC driver stand-in (sqlserver_odbc.c) built and registered, and the local-machine
# registry of Mono seeded with one database entry "sklep" as the back-office installation would.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
export DEBIAN_FRONTEND=noninteractive
pkgs="postgresql odbc-postgresql unixodbc-dev gcc libc6-dev"
dpkg -s $pkgs >/dev/null 2>&1 || { apt-get update -qq; apt-get install -y -qq $pkgs >/dev/null; }

# PostgreSQL
ver=$(ls /etc/postgresql | sort -n | tail -1)
hba=/etc/postgresql/$ver/main/pg_hba.conf
me=$(id -un)
if ! grep -q "etdruk-stub" "$hba"; then
    rules="# etdruk-stub
host all $me 127.0.0.1/32 trust
host all $me ::1/128 trust
host all all 127.0.0.1/32 scram-sha-256
host all all ::1/128 scram-sha-256"
    printf '%s\n%s\n' "$rules" "$(cat "$hba")" > "$hba"
fi
pg_ctlcluster "$ver" main start 2>/dev/null || pg_ctlcluster "$ver" main reload
until pg_isready -q -h 127.0.0.1; do sleep 0.5; done
psql_su() { su postgres -c "psql -q -v ON_ERROR_STOP=1 $*"; }
psql_su "-c \"DO \\\$\\\$ BEGIN
  IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'sa') THEN CREATE ROLE sa LOGIN PASSWORD 'Stub-sa-1'; END IF;
  IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = '$me') THEN CREATE ROLE \\\"$me\\\" LOGIN; END IF;
END \\\$\\\$\""
su postgres -c "psql -lqt" | cut -d'|' -f1 | grep -qw pcmarket || su postgres -c "createdb -O sa pcmarket"
su postgres -c "psql -q -v ON_ERROR_STOP=1 -d pcmarket" < <(echo "SET client_min_messages = warning; SET ROLE sa;"; cat "$here/schema.sql" "$here/data.sql"; echo "GRANT SELECT ON ALL TABLES IN SCHEMA public TO \"$me\";")

# The "SQL Server" ODBC driver stand-in
odbcdir=/usr/lib/$(gcc -print-multiarch)/odbc
mkdir -p /usr/local/lib/etdruk-stub
gcc -shared -fPIC -O2 -o /usr/local/lib/etdruk-stub/sqlserver_odbc.so "$here/sqlserver_odbc.c" \
    -DPSQLODBC="\"$odbcdir/psqlodbcw.so\"" -ldl -Wl,--no-as-needed "$odbcdir/psqlodbcw.so" -Wl,-rpath,"$odbcdir"
odbcinst -u -d -n "SQL Server" >/dev/null 2>&1 || true
printf '[SQL Server]\nDescription=Stand-in: PostgreSQL behind the SQL Server name\nDriver=/usr/local/lib/etdruk-stub/sqlserver_odbc.so\n' > /tmp/etdruk-odbcinst.ini
odbcinst -i -d -f /tmp/etdruk-odbcinst.ini >/dev/null

# Mono's local-machine registry: keys are lower-cased directories with a values.xml each
reg=/etc/mono/registry/LocalMachine/software
value() { printf '  <value name="%s" type="string">%s</value>\n' "$1" "$2"; }
mkdir -p "$reg/insoft/pcmwin/bazy/sklep" "$reg/odbc/odbc.ini/sklep" "$reg/odbc/odbc.ini/odbc data sources"
{ echo "<values>"; value Server localhost; value Database pcmarket; echo "</values>"; } > "$reg/odbc/odbc.ini/sklep/values.xml"
{ echo "<values>"; value sklep "SQL Server"; echo "</values>"; } > "$reg/odbc/odbc.ini/odbc data sources/values.xml"
echo "database stand-in ready: ODBC entry sklep -> pcmarket on localhost"
