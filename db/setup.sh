#!/usr/bin/env bash
# Starts the local MariaDB (lower_case_table_names=1), creates the program's database user from
# the settings in VelriVel.ini and loads db/schema/*.sql in order. Safe to run again.
set -euo pipefail
cd "$(dirname "$0")/.."
ini() { sed -n "s/^$1=//p" VelriVel.ini | tr -d '\r' | head -1; }
DBUSER=$(ini dbuser); DBPASS=$(ini dbpassword); DB=$(ini nomebanco)
cat > /etc/mysql/mariadb.conf.d/99-linear.cnf <<CNF
[mysqld]
lower_case_table_names=1
sql_mode=NO_ENGINE_SUBSTITUTION
max_allowed_packet=256M
CNF
if ! mariadb-admin ping >/dev/null 2>&1; then
  service mariadb start >/dev/null || (mysqld_safe >/dev/null 2>&1 &)
  for i in $(seq 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
fi
# CI starts from an empty database: LINEAR_RESET_DB=1 drops what earlier runs left
# (with the backup flag database help_gman and the repository half of help_gman, which the
# monitor keeps in the mysql database)
if [ "${LINEAR_RESET_DB:-0}" = 1 ]; then mariadb -e "DROP DATABASE IF EXISTS \`$DB\`; DROP DATABASE IF EXISTS help_gman; DROP TABLE IF EXISTS mysql.help_gman"; fi
mariadb -e "CREATE USER IF NOT EXISTS '$DBUSER'@'localhost' IDENTIFIED BY '$DBPASS';
  CREATE USER IF NOT EXISTS '$DBUSER'@'127.0.0.1' IDENTIFIED BY '$DBPASS';
  GRANT ALL PRIVILEGES ON *.* TO '$DBUSER'@'localhost' WITH GRANT OPTION;
  GRANT ALL PRIVILEGES ON *.* TO '$DBUSER'@'127.0.0.1' WITH GRANT OPTION;
  CREATE DATABASE IF NOT EXISTS \`$DB\`; FLUSH PRIVILEGES;"
for f in db/schema/*.sql; do
  [ -e "$f" ] || continue
  mariadb "$DB" < "$f"
done
