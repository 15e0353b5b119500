#!/usr/bin/env bash
# Starts what the library needs on this machine and points it there:
#   MariaDB (Debian's mariadb-server, installed when missing) with the database of src/Database/*.sql,
#   and the SQL Server stand-in of stubs/SqlServer on 127.0.0.1:1433, in the background.
# Source it (". ./start.sh") so that TIMEMANAGER_CONNECTION stays set for the commands after it.
here=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
port=${STANDIN_PORT:-1433}
export STANDIN_MARIADB="Server=127.0.0.1;Port=3306;User ID=timemanager;Password=timemanager;Database=timemanager"
export TIMEMANAGER_CONNECTION="Server=127.0.0.1,$port;Database=timemanager;User ID=timemanager;Password=timemanager;Encrypt=False;"

if ! command -v mysqld >/dev/null 2>&1; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null || return 1 2>/dev/null || exit 1
fi
if ! mariadb-admin ping --silent >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe --user=mysql >/tmp/timemanager-mariadb.log 2>&1 &)
  for i in $(seq 60); do mariadb-admin ping --silent >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb -e "DROP DATABASE IF EXISTS timemanager; CREATE DATABASE timemanager CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS 'timemanager'@'localhost' IDENTIFIED BY 'timemanager';
  CREATE USER IF NOT EXISTS 'timemanager'@'127.0.0.1' IDENTIFIED BY 'timemanager';
  GRANT ALL ON timemanager.* TO 'timemanager'@'localhost'; GRANT ALL ON timemanager.* TO 'timemanager'@'127.0.0.1';" || return 1 2>/dev/null || exit 1
for f in "$here"/src/Database/*.sql; do
  mariadb timemanager < "$f" || { echo "loading $f failed"; return 1 2>/dev/null || exit 1; }
done

if ! (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; then
  dotnet build "$here/stubs/SqlServer" -c Release -v q -nologo >/tmp/timemanager-standin-build.log 2>&1 || { cat /tmp/timemanager-standin-build.log; return 1 2>/dev/null || exit 1; }
  (dotnet "$here"/stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll "$port" >/tmp/timemanager-standin.log 2>&1 &)
  for i in $(seq 30); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 1; done
fi
echo "MariaDB and the SQL Server stand-in are up; TIMEMANAGER_CONNECTION=$TIMEMANAGER_CONNECTION"
