#!/bin/bash
# Corre el comando dado con MariaDB y el sustituto de SQL Server en 127.0.0.1:1433
cd "$(dirname "$0")/.."
dpkg -s mono-devel mariadb-server &>/dev/null || { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel mariadb-server; } >/dev/null
service mariadb start >/dev/null
mariadb -e "DROP DATABASE IF EXISTS sent; CREATE DATABASE sent; GRANT ALL ON sent.* TO sent@localhost IDENTIFIED BY 'sent'"
cat db/schema.sql example/datos.sql | mariadb sent
dotnet build stubs -o /tmp/servidor -v q >/dev/null || exit 1
mono /tmp/servidor/Servidor.exe 1433 & sleep 2
"$@"; rc=$?
kill %1
exit $rc
