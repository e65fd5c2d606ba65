#!/bin/sh
# Starts MariaDB where it is not running, then loads schema.sql anew.
set -e
cd "$(dirname "$0")"
mariadb-admin ping >/dev/null 2>&1 || service mariadb start >/dev/null
mariadb < schema.sql
