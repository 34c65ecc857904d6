#!/usr/bin/env bash
# Starts, when they are not running, what the program needs on this machine: MariaDB (root's
# password and the database from src/Settings, with src/schema.sql loaded) and the site stand-in
# (stubs/SunatSite) on port SUNAT_PORT. Run it after the build.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
data=${DB_DIR:-/tmp/consultasunat-db}
sock=$data/mysqld.sock
port=${SUNAT_PORT:-8091}
db=$(tr -d '\r\n' < "$root/src/Settings/BD.txt")
pwd=$(tr -d '\r\n' < "$root/src/Settings/SERVER1.txt")

if ! mariadb-admin --socket="$sock" ping >/dev/null 2>&1; then
  [ -d "$data/mysql" ] || mariadb-install-db --user=root --datadir="$data" >/dev/null
  mariadbd --user=root --datadir="$data" --socket="$sock" --bind-address=127.0.0.1 --port=3306 >"$data.log" 2>&1 &
  for _ in $(seq 60); do mariadb-admin --socket="$sock" ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb --socket="$sock" -uroot <<SQL
alter user root@localhost identified via unix_socket or mysql_native_password using password('$pwd');
create database if not exists \`$db\`;
use \`$db\`;
source $root/src/schema.sql
SQL

if ! (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
  mono "$root/stubs/SunatSite/bin/Debug/net48/SunatSite.exe" "$port" >/tmp/sunatsite.log 2>&1 &
  for _ in $(seq 30); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 1; done
fi
