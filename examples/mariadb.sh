#!/usr/bin/env bash
# Installs and starts MariaDB on 127.0.0.1 for the database tables, when it is not running yet:
# registers MariaDB's ODBC driver also under the name that RenlaLix knows, and creates the
# database rtd, its user renlalix and the example table rtd.quotes.
set -euo pipefail
sudo=""
[ "$(id -u)" = 0 ] || sudo=sudo
missing=()
for package in mariadb-server odbc-mariadb unixodbc; do
  dpkg -s "$package" >/dev/null 2>&1 || missing+=("$package")
done
if [ ${#missing[@]} -gt 0 ]; then
  $sudo apt-get update
  DEBIAN_FRONTEND=noninteractive $sudo apt-get install -y "${missing[@]}"
fi
if ! grep -q '^\[MySQL ODBC 8.0 Unicode Driver\]' /etc/odbcinst.ini; then
  printf '\n[MySQL ODBC 8.0 Unicode Driver]\nDriver=libmaodbc.so\n' | $sudo tee -a /etc/odbcinst.ini >/dev/null
fi
if ! $sudo mysqladmin ping >/dev/null 2>&1; then
  $sudo mkdir -p /run/mysqld
  $sudo chown mysql:mysql /run/mysqld
  $sudo sh -c 'mysqld_safe --bind-address=127.0.0.1 >/dev/null 2>&1 &'
  for _ in $(seq 60); do
    $sudo mysqladmin ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
$sudo mysql <<'SQL'
CREATE DATABASE IF NOT EXISTS rtd;
CREATE USER IF NOT EXISTS 'renlalix'@'localhost' IDENTIFIED BY 'renlalix';
CREATE USER IF NOT EXISTS 'renlalix'@'127.0.0.1' IDENTIFIED BY 'renlalix';
GRANT ALL ON rtd.* TO 'renlalix'@'localhost';
GRANT ALL ON rtd.* TO 'renlalix'@'127.0.0.1';
CREATE TABLE IF NOT EXISTS rtd.quotes (symbol VARCHAR(10) PRIMARY KEY, name VARCHAR(50), last DOUBLE);
INSERT IGNORE INTO rtd.quotes VALUES ('MSFT', 'Microsoft', 420.5), ('IBM', 'IBM', 215.25);
SQL
