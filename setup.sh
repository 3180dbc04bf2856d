#!/usr/bin/env bash
# Installs what the tests and the example need from Debian's packages (Mono, MariaDB), starts MariaDB
# if it is not running, and creates the user that the connection string in BACKOFFICE_DB names
# (default below) with the right to create databases, and its database loaded with src/Schema.sql.
set -euo pipefail
cd "$(dirname "$0")"
: "${BACKOFFICE_DB:=Server=127.0.0.1;Port=3306;User ID=backoffice;Password=backoffice;Database=backoffice}"
field() { tr ';' '\n' <<<"$BACKOFFICE_DB" | sed -n "s/^ *$1 *= *//Ip" | head -1; }
user=$(field 'User ID'); password=$(field Password); database=$(field Database)

packages="mono-runtime mono-devel libmono-system-web4.0-cil mariadb-server"
missing=$(for p in $packages; do dpkg-query -W -f='${Status}' "$p" 2>/dev/null | grep -q 'ok installed' || echo "$p"; done)
if [ -n "$missing" ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing
fi

if ! mysqladmin ping --silent >/dev/null 2>&1; then
  service mariadb start
  for _ in $(seq 30); do mysqladmin ping --silent >/dev/null 2>&1 && break; sleep 1; done
fi

mysql -u root <<SQL
CREATE USER IF NOT EXISTS '$user'@'localhost' IDENTIFIED BY '$password';
CREATE USER IF NOT EXISTS '$user'@'127.0.0.1' IDENTIFIED BY '$password';
GRANT ALL PRIVILEGES ON *.* TO '$user'@'localhost';
GRANT ALL PRIVILEGES ON *.* TO '$user'@'127.0.0.1';
SQL
if [ -n "$database" ] && ! mysql -u root -e "USE \`$database\`" 2>/dev/null; then
  mysql -u root -e "CREATE DATABASE \`$database\`"
  cat src/Schema.sql stubs/StubErrorDetail.sql | mysql -u root "$database"
fi
