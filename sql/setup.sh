#!/usr/bin/env bash
# Starts the local MariaDB server if it is not running, creates the test database and user on
# 127.0.0.1 (the tests' FontoConnectionString) and loads the schema. Run as root.
set -euo pipefail
cd "$(dirname "$0")"
if ! mysqladmin ping --silent 2>/dev/null; then
  service mariadb start >/dev/null || { mysqld_safe >/dev/null 2>&1 & }
  for _ in $(seq 1 30); do mysqladmin ping --silent 2>/dev/null && break; sleep 1; done
fi
mysql -u root <<'SQL'
CREATE DATABASE IF NOT EXISTS bravino_test;
CREATE USER IF NOT EXISTS 'bravino'@'127.0.0.1' IDENTIFIED BY 'bravino';
CREATE USER IF NOT EXISTS 'bravino'@'localhost' IDENTIFIED BY 'bravino';
GRANT ALL ON bravino_test.* TO 'bravino'@'127.0.0.1';
GRANT ALL ON bravino_test.* TO 'bravino'@'localhost';
FLUSH PRIVILEGES;
SQL
mysql -u root bravino_test < schema.sql
