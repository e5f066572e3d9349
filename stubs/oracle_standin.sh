#!/usr/bin/env bash
# Stand-in for the Oracle database that CLS_ODBC was written for, which can't be had here.
# Installs from Debian Mono, Xvfb, unixODBC, MariaDB and PostgreSQL with their ODBC drivers, starts
# both servers on this machine and creates on each the database clsodbc, the ordinary user
# clsuser/clspass and the DBA user clsdba/dbapass, with a DSN for each pointing at localhost:
# CLSODBC_MARIADB and CLSODBC_PG. On MariaDB also the account '/' with no password (Oracle's OS
# login, "UID= / ") and the views V$INSTANCE and DBA_TABLES with a ROWNUM column, which answer
# ORA-00942 to any user but one with global SELECT, the DBA. Running it again is harmless.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
PKGS="mono-devel xvfb xauth unixodbc odbc-mariadb mariadb-server odbc-postgresql postgresql"
dpkg -s $PKGS >/dev/null 2>&1 || { apt-get update; apt-get install -y --no-install-recommends $PKGS; }

# MariaDB. A server that was killed may still be exiting: its pid file would stop mysqld_safe, so it
# goes, and the new server waits for the old one's locks.
if ! mariadb -e 'SELECT 1' >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld && rm -f /run/mysqld/mysqld.pid
    setsid mysqld_safe >/dev/null 2>&1 < /dev/null &
    for i in $(seq 60); do mariadb -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb <<'SQL'
CREATE DATABASE IF NOT EXISTS clsodbc;
CREATE USER IF NOT EXISTS 'clsuser'@'localhost' IDENTIFIED BY 'clspass';
CREATE USER IF NOT EXISTS 'clsdba'@'localhost' IDENTIFIED BY 'dbapass';
CREATE USER IF NOT EXISTS '/'@'localhost';
GRANT ALL ON clsodbc.* TO 'clsuser'@'localhost', '/'@'localhost';
GRANT ALL ON *.* TO 'clsdba'@'localhost';
USE clsodbc;
DELIMITER //
CREATE OR REPLACE FUNCTION ORA_DICTIONARY() RETURNS INT READS SQL DATA
BEGIN
    IF NOT EXISTS (SELECT 1 FROM mysql.user WHERE CONCAT(User, '@', Host) = USER() AND Select_priv = 'Y') THEN
        SIGNAL SQLSTATE '42S02' SET MESSAGE_TEXT = 'ORA-00942: table or view does not exist';
    END IF;
    RETURN 1;
END//
DELIMITER ;
CREATE OR REPLACE VIEW `V$INSTANCE` AS
    SELECT 1 AS ROWNUM, VERSION() AS VERSION FROM DUAL WHERE ORA_DICTIONARY() = 1;
CREATE OR REPLACE VIEW DBA_TABLES AS
    SELECT ROW_NUMBER() OVER () AS ROWNUM, TABLE_SCHEMA AS OWNER, TABLE_NAME
    FROM information_schema.TABLES WHERE ORA_DICTIONARY() = 1;
SQL

# PostgreSQL. A server that was killed may still be exiting, and then the cluster won't start yet.
for i in $(seq 60); do
    runuser -u postgres -- psql -qc 'SELECT 1' >/dev/null 2>&1 && break
    pg_ctlcluster 15 main start || sleep 1
done
runuser -u postgres -- psql -q <<'SQL'
DO $$BEGIN
IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'clsuser') THEN CREATE ROLE clsuser LOGIN PASSWORD 'clspass'; END IF;
IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'clsdba') THEN CREATE ROLE clsdba LOGIN SUPERUSER PASSWORD 'dbapass'; END IF;
END$$;
SELECT 'CREATE DATABASE clsodbc OWNER clsuser' WHERE NOT EXISTS (SELECT FROM pg_database WHERE datname = 'clsodbc')\gexec
SQL

# DSNs
odbcinst -i -s -l -r >/dev/null <<'INI'
[CLSODBC_MARIADB]
Driver=MariaDB Unicode
Server=localhost
Database=clsodbc

[CLSODBC_PG]
Driver=PostgreSQL Unicode
Servername=localhost
Port=5432
Database=clsodbc
INI
