#!/usr/bin/env bash
# Installs what the build, the programs and the tests need on Debian, starts MariaDB, creates the
# database, its user and tables, and puts the shipped Config.ini where each program reads it.
set -euo pipefail
cd "$(dirname "$0")"
need=""
command -v mono >/dev/null || need="$need mono-complete"
command -v mono-service >/dev/null || need="$need mono-4.0-service"
command -v xvfb-run >/dev/null || need="$need xvfb xauth"
command -v mysqld >/dev/null || need="$need mariadb-server"
command -v gcc >/dev/null || need="$need gcc"
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
if ! mysqladmin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld
  (mysqld_safe --user=root >/dev/null 2>&1 &)
  for _ in $(seq 60); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql <<'SQL'
CREATE DATABASE IF NOT EXISTS obmemex;
CREATE USER IF NOT EXISTS 'obmemex'@'localhost' IDENTIFIED BY 'obmemex';
CREATE USER IF NOT EXISTS 'obmemex'@'127.0.0.1' IDENTIFIED BY 'obmemex';
GRANT ALL ON obmemex.* TO 'obmemex'@'localhost';
GRANT ALL ON obmemex.* TO 'obmemex'@'127.0.0.1';
SQL
mysql obmemex < config/schema.sql
mkdir -p "$HOME/Obmemex/Config" "$HOME/Obmemex/Log" /ObmemexS/Config /ObmemexS/Log
cp -n config/Config.ini "$HOME/Obmemex/Config/Config.ini"
cp -n config/Config.ini /ObmemexS/Config/Config.ini
