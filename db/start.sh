#!/bin/bash
# Starts MariaDB on this machine, makes the library's user and loads db/schema.sql.
set -e
cd "$(dirname "$0")"
if ! mysqladmin -uroot status >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    (mysqld_safe >/dev/null 2>&1 &)
    for i in $(seq 60); do mysqladmin -uroot status >/dev/null 2>&1 && break; sleep 1; done
fi
mysql -uroot -e "CREATE USER IF NOT EXISTS 'relatorio'@'localhost' IDENTIFIED BY 'relatorio'; CREATE USER IF NOT EXISTS 'relatorio'@'127.0.0.1' IDENTIFIED BY 'relatorio'; GRANT ALL ON *.* TO 'relatorio'@'localhost'; GRANT ALL ON *.* TO 'relatorio'@'127.0.0.1';"
mysql -uroot < schema.sql
