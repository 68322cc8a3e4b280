#!/usr/bin/env bash
# Stand-in setup: installs what the SQL Server stand-in and the screen need (Mono, MariaDB, Xvfb),
# starts MariaDB on this machine, creates the database and its user, loads db/schema.sql and
# starts Xvfb on display :99. Running it again does no harm.
set -e
cd "$(dirname "$0")/.."
faltando=""
command -v mono >/dev/null || faltando="$faltando mono-complete"
command -v mariadbd >/dev/null || faltando="$faltando mariadb-server"
command -v Xvfb >/dev/null || faltando="$faltando xvfb"
locale -a 2>/dev/null | grep -qi '^pt_BR.utf8$' || faltando="$faltando locales"
if [ -n "$faltando" ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q $faltando
fi
if ! locale -a | grep -qi '^pt_BR.utf8$'; then
  sed -i 's/^# *pt_BR.UTF-8/pt_BR.UTF-8/' /etc/locale.gen
  grep -q '^pt_BR.UTF-8' /etc/locale.gen || echo 'pt_BR.UTF-8 UTF-8' >> /etc/locale.gen
  locale-gen
fi
if ! mariadb-admin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  [ -d /var/lib/mysql/mysql ] || mariadb-install-db --user=mysql >/dev/null
  (mariadbd-safe --user=mysql >/dev/null 2>&1 &)
  for i in $(seq 1 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb <<SQL
CREATE DATABASE IF NOT EXISTS jalnemex CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'jalnemex'@'localhost' IDENTIFIED BY 'jalnemex';
CREATE USER IF NOT EXISTS 'jalnemex'@'127.0.0.1' IDENTIFIED BY 'jalnemex';
GRANT ALL ON jalnemex.* TO 'jalnemex'@'localhost';
GRANT ALL ON jalnemex.* TO 'jalnemex'@'127.0.0.1';
SQL
mariadb jalnemex < db/schema.sql
if ! pgrep -x Xvfb >/dev/null; then
  (Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &)
  sleep 1
fi
