#!/bin/bash
# Script de preparación de los servidores locales (arranque y pruebas): instala y arranca MariaDB,
# carga las zonas horarias, crea el usuario de src/App.config, carga el esquema central
# (src/Parkingestion.sql) y los de los sistemas externos (saga, 3access, parkapp), y arranca el
# sustituto de SQL Server (stubs/sqlserver). Con --datos carga además los datos de ejemplo.
set -euo pipefail
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive
if ! command -v mariadbd >/dev/null; then
  apt-get install -y -qq mariadb-server >/dev/null
fi
if ! mysqladmin ping --silent >/dev/null 2>&1; then
  /etc/init.d/mariadb start >/dev/null
fi
mysql -e "CREATE USER IF NOT EXISTS 'historico'@'127.0.0.1' IDENTIFIED BY 'historico';
  CREATE USER IF NOT EXISTS 'historico'@'localhost' IDENTIFIED BY 'historico';
  GRANT ALL ON *.* TO 'historico'@'127.0.0.1'; GRANT ALL ON *.* TO 'historico'@'localhost';"
if [ "$(mysql -N -e "SELECT CONVERT_TZ(NOW(),'UTC','Europe/Madrid') IS NULL")" = 1 ]; then
  mysql_tzinfo_to_sql /usr/share/zoneinfo 2>/dev/null | mysql mysql
fi
for esquema in src/Parkingestion.sql stubs/saga.sql stubs/3access.sql stubs/parkapp.sql; do
  mysql --default-character-set=utf8mb4 < "$esquema"
done
if [ "${1:-}" = "--datos" ]; then
  mysql --default-character-set=utf8mb4 < stubs/datos_ejemplo.sql
fi
# Sustituto de SQL Server: escucha en 127.0.0.1:1433 (y UDP 1434 para la instancia SAGA).
if [ -f /tmp/sqlserver-sustituto.pid ]; then kill "$(cat /tmp/sqlserver-sustituto.pid)" 2>/dev/null || true; fi
dotnet build stubs/sqlserver -c Release -o stubs/sqlserver/bin/salida -v q -nologo >/dev/null
nohup dotnet stubs/sqlserver/bin/salida/sqlserver.dll 127.0.0.1 1433 127.0.0.1 > /tmp/sqlserver-sustituto.log 2>&1 &
echo $! > /tmp/sqlserver-sustituto.pid
for _ in $(seq 1 50); do
  (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null && exit 0
  sleep 0.2
done
echo "El sustituto de SQL Server no arranca" >&2; cat /tmp/sqlserver-sustituto.log >&2; exit 1
