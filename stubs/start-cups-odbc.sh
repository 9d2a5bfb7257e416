#!/usr/bin/env bash
# Starts CUPS with two print queues of cups-pdf (PDF, PDF2) for Printers, and declares the unixODBC data
# source ObsaTix_MariaDB (driver "MariaDB Unicode" of odbc-mariadb) for the MariaDB on 127.0.0.1, for ODBClib.
set -e
export LC_ALL=C
running() { lpstat -r 2>/dev/null | grep -qx "scheduler is running"; }
running || { cupsd; for i in $(seq 30); do running && break; sleep 1; done; }
for q in PDF PDF2; do
  lpstat -p "$q" >/dev/null 2>&1 || lpadmin -p "$q" -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null
done
lpstat -d 2>/dev/null | grep -q ': ' || lpoptions -d PDF >/dev/null
odbcinst -q -s -n ObsaTix_MariaDB >/dev/null 2>&1 || odbcinst -i -s -l -r >/dev/null <<INI
[ObsaTix_MariaDB]
Description=MariaDB of the stand-ins
Driver=MariaDB Unicode
Server=127.0.0.1
Port=${SBO_DB_PORT:-3306}
User=${SBO_DB_USER:-sbo}
Password=${SBO_DB_PASSWORD:-sbo}
INI
echo "CUPS ready ($(lpstat -p | cut -d' ' -f2 | tr '\n' ' ')); ODBC data source ObsaTix_MariaDB"
