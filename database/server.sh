#!/usr/bin/env bash
# Starts the local MariaDB (no systemd here) when it does not answer yet, and lets root in over
# 127.0.0.1 with the password in ERP_DB_PASSWORD (empty by default), as the tests and install.sh expect.
set -euo pipefail
ping() { mariadb-admin --protocol=socket ping >/dev/null 2>&1; }
if ! ping; then
  [ -d /var/lib/mysql/mysql ] || mariadb-install-db --user=mysql >/dev/null
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mariadbd-safe --user=mysql --bind-address=127.0.0.1 >/dev/null 2>&1 &)
  for _ in $(seq 1 60); do ping && break; sleep 1; done
  ping || { echo "MariaDB did not start" >&2; exit 1; }
fi
mariadb --protocol=socket -uroot -e \
  "ALTER USER 'root'@'localhost' IDENTIFIED VIA mysql_native_password USING PASSWORD('${ERP_DB_PASSWORD:-}') OR unix_socket;" 2>/dev/null \
  || true
