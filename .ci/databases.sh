#!/bin/sh
# Installs and starts the databases that the tests of 016_ObroTec use (tests/ObroTec.Tests).
# Run as root on Debian 12; safe to run again. Firebird is optional: when it does not install or
# start, the script says so and goes on (its tests then skip).
#   SQLite ODBC:     unixodbc + libsqliteodbc (driver "SQLite3")
#   MSSQL-ODBC:      PostgreSQL + odbc-postgresql (driver "PostgreSQL Unicode"), role/database obrotec
#   Firebird:        firebird3.0-server, user OBROTEC (role RDB$ADMIN), database /var/lib/firebird/3.0/data/obrotec.fdb
set -u
export DEBIAN_FRONTEND=noninteractive

need=""
for p in unixodbc libsqliteodbc postgresql odbc-postgresql; do
    dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
    apt-get update -q || exit 1
    apt-get install -y -q $need || exit 1
fi

# PostgreSQL: start the first cluster and make role and database obrotec (password obrotec).
ver=$(pg_lsclusters -h 2>/dev/null | awk 'NR==1{print $1}')
clu=$(pg_lsclusters -h 2>/dev/null | awk 'NR==1{print $2}')
if [ -z "$ver" ]; then
    ver=$(ls /usr/lib/postgresql | sort -n | tail -1); clu=main
    pg_createcluster "$ver" "$clu" || exit 1
fi
pg_ctlcluster "$ver" "$clu" status >/dev/null 2>&1 || pg_ctlcluster "$ver" "$clu" start || exit 1
for i in 1 2 3 4 5 6 7 8 9 10; do su postgres -c "psql -qtAc 'select 1'" >/dev/null 2>&1 && break; sleep 1; done
su postgres -c "psql -qtAc \"select 1 from pg_roles where rolname='obrotec'\"" | grep -q 1 ||
    su postgres -c "psql -qc \"create role obrotec login password 'obrotec'\"" || exit 1
su postgres -c "psql -qtAc \"select 1 from pg_database where datname='obrotec'\"" | grep -q 1 ||
    su postgres -c "createdb -O obrotec obrotec" || exit 1

# Firebird (optional).
firebird() {
    dpkg -s firebird3.0-server >/dev/null 2>&1 || {
        [ -n "$need" ] || apt-get update -q
        apt-get install -y -q firebird3.0-server || return 1
    }
    if ! pgrep -u firebird -x firebird >/dev/null 2>&1; then
        install -d -o firebird -g firebird /run/firebird3.0
        su -s /bin/sh firebird -c "/usr/sbin/fbguard -daemon -forever" || return 1
    fi
    for i in 1 2 3 4 5 6 7 8 9 10; do ss -ltn 2>/dev/null | grep -q ':3050 ' && break; sleep 1; done
    . /etc/firebird/3.0/SYSDBA.password
    db=/var/lib/firebird/3.0/data/obrotec.fdb
    sys="-q -user $ISC_USER -password $ISC_PASSWORD"
    [ -f "$db" ] || echo "create database 'localhost:$db';" | isql-fb $sys || return 1
    echo "select sec\$user_name from sec\$users where sec\$user_name='OBROTEC';" | isql-fb $sys "localhost:$db" | grep -q OBROTEC ||
        echo "create user obrotec password 'obrotec'; commit;" | isql-fb $sys "localhost:$db" || return 1
    # the tests connect with the role RDB$ADMIN, which lets them create tables in this database
    echo "grant rdb\$admin to obrotec; commit;" | isql-fb $sys "localhost:$db" || return 1
}
firebird || echo "databases.sh: Firebird is not available; its tests will skip."
exit 0
