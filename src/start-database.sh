#!/usr/bin/env bash
# Starts MariaDB on 127.0.0.1 (unless it answers already), creates the database and its user,
# and loads src/schema.sql. The database name may be given (default robin_pdfimporter).
set -euo pipefail
db=${1:-robin_pdfimporter}
cd "$(dirname "$0")/.."
if ! mariadb -e 'select 1' >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe --bind-address=127.0.0.1 --port=3306 >/dev/null 2>&1 &)
  for i in $(seq 1 60); do mariadb -e 'select 1' >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb -e "CREATE DATABASE IF NOT EXISTS $db CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS 'robin'@'127.0.0.1' IDENTIFIED BY 'robin';
  CREATE USER IF NOT EXISTS 'robin'@'localhost' IDENTIFIED BY 'robin';
  GRANT ALL ON $db.* TO 'robin'@'127.0.0.1';
  GRANT ALL ON $db.* TO 'robin'@'localhost';"
mariadb $db < src/schema.sql
