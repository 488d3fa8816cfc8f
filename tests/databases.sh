#!/usr/bin/env bash
# Starts MariaDB and PostgreSQL on this machine and makes the tests' user rdmd (password rdmd)
# and database rdmd_test on each; the tests make their own tables.
set -eu
service mariadb start > /dev/null
mysql -e "CREATE DATABASE IF NOT EXISTS rdmd_test; CREATE USER IF NOT EXISTS 'rdmd'@'%' IDENTIFIED BY 'rdmd'; GRANT ALL ON rdmd_test.* TO 'rdmd'@'%';"
pg_ctlcluster "$(ls /etc/postgresql | sort -V | tail -1)" main start 2>/dev/null || true
su postgres -c "psql -qc \"DO \\\$\\\$ BEGIN CREATE ROLE rdmd LOGIN PASSWORD 'rdmd'; EXCEPTION WHEN duplicate_object THEN NULL; END \\\$\\\$\""
su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'rdmd_test'\"" | grep -q 1 || su postgres -c "createdb -O rdmd rdmd_test"
