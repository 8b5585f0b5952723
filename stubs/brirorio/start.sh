#!/usr/bin/env bash
# Stand-in for the BriroRio server: installs MariaDB if missing, starts it on 127.0.0.1:3306 and
# loads the schema, the get_data procedure and the app account (brirorio / brirorio).
set -eu
here=$(cd "$(dirname "$0")" && pwd)

if ! command -v mariadbd >/dev/null 2>&1; then
    apt-get update -q >/dev/null
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q mariadb-server >/dev/null
fi

if ! mariadb-admin ping --silent >/dev/null 2>&1; then
    mkdir -p /run/mysqld
    chown mysql:mysql /run/mysqld
    [ -d /var/lib/mysql/mysql ] || mariadb-install-db --user=mysql --datadir=/var/lib/mysql >/dev/null
    nohup mariadbd --user=mysql --bind-address=127.0.0.1 --port=3306 >/tmp/brirorio-mariadb.log 2>&1 &
    for _ in $(seq 60); do
        mariadb-admin ping --silent >/dev/null 2>&1 && break
        sleep 1
    done
fi

mariadb --default-character-set=utf8mb4 < "$here/schema.sql"
echo "BriroRio stand-in is running on 127.0.0.1:3306 (databases 01 and 01_x)."
