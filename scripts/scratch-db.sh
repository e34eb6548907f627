#!/bin/bash
# Starts a scratch MariaDB server for the data source NAME on PORT (default TCMA on 3307) unless
# it is running, loads db/schema.sql and registers the data source from db/tcma-dsn.ini.
# The server's basedir is .run/NAME and holds the my.ini that backup and restore look for.
set -e
NAME=${1:-TCMA}
PORT=${2:-3307}
ROOT=$(cd "$(dirname "$0")/.." && pwd)
BASE=$ROOT/.run/$NAME
mkdir -p "$BASE"
cat > "$BASE/my.ini" <<INI
[mysqld]
basedir=$BASE
datadir=$BASE/data
socket=$BASE/mysqld.sock
pid-file=$BASE/mysqld.pid
log-error=$BASE/error.log
port=$PORT
bind-address=127.0.0.1
user=root
lc-messages-dir=/usr/share/mysql
innodb_max_dirty_pages_pct=0

[client]
socket=$BASE/mysqld.sock
user=root
INI
if ! mariadb-admin --defaults-file="$BASE/my.ini" ping >/dev/null 2>&1; then
  if [ ! -d "$BASE/data/mysql" ]; then
    mariadb-install-db --no-defaults --basedir=/usr --datadir="$BASE/data" --user=root \
      --auth-root-authentication-method=normal >/dev/null
  fi
  setsid mariadbd --defaults-file="$BASE/my.ini" >/dev/null 2>&1 < /dev/null &
  for _ in $(seq 60); do
    mariadb-admin --defaults-file="$BASE/my.ini" ping >/dev/null 2>&1 && break
    sleep 0.5
  done
fi
mariadb --defaults-file="$BASE/my.ini" < "$ROOT/db/schema.sql"
odbcinst -u -s -h -n "$NAME" >/dev/null 2>&1 || true
sed -e "s/^\[TCMA\]/[$NAME]/" -e "s/^PORT=.*/PORT=$PORT/" "$ROOT/db/tcma-dsn.ini" > "$BASE/dsn.ini"
odbcinst -i -s -h -f "$BASE/dsn.ini"
