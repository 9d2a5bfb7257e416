#!/usr/bin/env bash
# Starts the MariaDB server that the stand-ins keep their data in, on 127.0.0.1:${SBO_DB_PORT:-3306},
# with the stand-ins' login (SBO_DB_USER / SBO_DB_PASSWORD, by default sbo / sbo). Table names ignore
# case, as SQL Server's do (the code names a table "@IXVINOR_LIC" that it created as "IXVINOR_Lic"):
# the data directory is made for lower_case_table_names=1.
set -e
port=${SBO_DB_PORT:-3306}
if ! mariadb-admin --protocol=tcp -h 127.0.0.1 -P "$port" -u "${SBO_DB_USER:-sbo}" -p"${SBO_DB_PASSWORD:-sbo}" ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  datadir=/var/lib/mysql-standin
  if [ ! -d "$datadir/mysql" ]; then
    mkdir -p "$datadir" && chown mysql:mysql "$datadir"
    mariadb-install-db --user=mysql --datadir="$datadir" --lower-case-table-names=1 >/dev/null
  fi
  (mariadbd --user=mysql --datadir="$datadir" --lower-case-table-names=1 --bind-address=127.0.0.1 --port="$port" \
    --max-connections=500 >/tmp/mariadb.log 2>&1 &)
  for i in $(seq 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
  mariadb -e "CREATE USER IF NOT EXISTS '${SBO_DB_USER:-sbo}'@'%' IDENTIFIED BY '${SBO_DB_PASSWORD:-sbo}';
    CREATE USER IF NOT EXISTS '${SBO_DB_USER:-sbo}'@'localhost' IDENTIFIED BY '${SBO_DB_PASSWORD:-sbo}';
    GRANT ALL ON *.* TO '${SBO_DB_USER:-sbo}'@'%' WITH GRANT OPTION;
    GRANT ALL ON *.* TO '${SBO_DB_USER:-sbo}'@'localhost' WITH GRANT OPTION; FLUSH PRIVILEGES;"
fi
echo "MariaDB ready on 127.0.0.1:$port"
