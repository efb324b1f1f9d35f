#!/bin/bash
# Inicia MariaDB y el sustituto de SQL Server (Servidor.vb) en 127.0.0.1:1433, corre el comando dado y los detiene.
cd "$(dirname "$0")/.."
dpkg -s mono-devel mariadb-server >/dev/null 2>&1 || { apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -yq mono-devel mariadb-server; } >/dev/null
service mariadb start >/dev/null || exit 1
mariadb -e "DROP DATABASE IF EXISTS sent; CREATE DATABASE sent; CREATE USER IF NOT EXISTS sent@localhost IDENTIFIED BY 'sent'; GRANT ALL ON sent.* TO sent@localhost"
mariadb sent < db/schema.sql
dotnet build stubs -o /tmp/servidor -v q -nologo >/dev/null || exit 1
mono /tmp/servidor/Servidor.exe 1433 & pid=$!
sleep 2
"$@"; rc=$?
kill $pid
exit $rc
