#!/usr/bin/env bash
# Starts Firebird 3 and MariaDB and makes them answer as the code expects (run as root):
# Firebird: SYSDBA / masterkey on localhost.
# MariaDB: lower_case_table_names=1, no strict mode, root over TCP with an empty password, database "tanda",
# and the host name "tanda" for this machine.
set -euo pipefail

if ! grep -qE '^[^#]*[[:space:]]tanda([[:space:]]|$)' /etc/hosts; then
    echo "127.0.0.1 tanda" >> /etc/hosts
fi

service firebird3.0 start || true
# The package sets a random SYSDBA password, kept in SYSDBA.password; the code uses masterkey.
# Change it through the running server with the package's password, then keep masterkey in that file.
fbpw=/etc/firebird/3.0/SYSDBA.password
for i in $(seq 1 30); do
    if fbsvcmgr localhost:service_mgr -user SYSDBA -password masterkey info_server_version >/dev/null 2>&1; then
        break
    fi
    old=$(sed -n 's/^ISC_PASSWORD="\{0,1\}\([^"]*\)"\{0,1\}$/\1/p' "$fbpw")
    fbsvcmgr localhost:service_mgr -user SYSDBA -password "$old" action_modify_user sec_username SYSDBA sec_password masterkey >/dev/null 2>&1 \
        && sed -i 's/^ISC_PASSWORD=.*/ISC_PASSWORD="masterkey"/' "$fbpw"
    sleep 1
done
if ! fbsvcmgr localhost:service_mgr -user SYSDBA -password masterkey info_server_version >/dev/null 2>&1; then
    echo "start-databases.sh: Firebird refuses SYSDBA/masterkey (and the password in $fbpw); the tests can't use it." >&2
    exit 1
fi

cat > /etc/mysql/mariadb.conf.d/99-tanda.cnf <<'CNF'
[mysqld]
lower_case_table_names = 1
# Not strict: the code stores unset dates as 0001-01-01, which strict mode refuses.
sql_mode = ERROR_FOR_DIVISION_BY_ZERO,NO_AUTO_CREATE_USER,NO_ENGINE_SUBSTITUTION
bind-address = 127.0.0.1
CNF
service mariadb start || service mariadb restart
for i in $(seq 1 30); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
mysql -uroot <<'SQL'
ALTER USER 'root'@'localhost' IDENTIFIED VIA unix_socket OR mysql_native_password USING PASSWORD('');
CREATE DATABASE IF NOT EXISTS tanda;
SQL
