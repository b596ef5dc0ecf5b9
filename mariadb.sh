#!/usr/bin/env bash
# Installs and starts a local MariaDB server on 127.0.0.1:3306 with the account the stubs log in with.
set -e
if ! command -v mariadbd >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server mariadb-client
fi
if ! mariadb-admin --host=127.0.0.1 --port=3306 ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld /var/lib/mysql
  [ -d /var/lib/mysql/mysql ] || mariadb-install-db --user=root --datadir=/var/lib/mysql >/dev/null
  nohup mariadbd --user=root --datadir=/var/lib/mysql --bind-address=127.0.0.1 --port=3306 >/tmp/mariadbd.log 2>&1 &
  for i in $(seq 60); do
    mariadb-admin --host=127.0.0.1 --port=3306 ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
mariadb -uroot <<'SQL'
CREATE USER IF NOT EXISTS 'pos'@'localhost' IDENTIFIED BY 'pos';
CREATE USER IF NOT EXISTS 'pos'@'%' IDENTIFIED BY 'pos';
GRANT ALL PRIVILEGES ON *.* TO 'pos'@'localhost';
GRANT ALL PRIVILEGES ON *.* TO 'pos'@'%';
SQL
