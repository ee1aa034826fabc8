# Sourced by start.sh and test.sh: starts MariaDB (the MySQL and ODBC sources) and the SQL Server
# stand-in (stubs/SqlServerStandIn, port 1433, databases in data/) when they are not running, and
# stops on exit what it started.
here=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
export MONO_IOMAP=all
started=()
stop_services() {
  for service in "${started[@]}"; do
    if [ "$service" = mariadb ]; then mariadb-admin shutdown; else kill "$service"; fi
  done
}
trap stop_services EXIT
if ! mariadb-admin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe >/dev/null 2>&1 &)
  for i in $(seq 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
  started+=(mariadb)
fi
mariadb <<'SQL'
CREATE DATABASE IF NOT EXISTS drame;
CREATE USER IF NOT EXISTS 'drame'@'localhost' IDENTIFIED BY 'drame';
CREATE USER IF NOT EXISTS 'drame'@'127.0.0.1' IDENTIFIED BY 'drame';
GRANT ALL ON drame.* TO 'drame'@'localhost', 'drame'@'127.0.0.1';
SQL
dotnet build "$here/stubs/SqlServerStandIn" -nologo -v q
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  mkdir -p "$here/data"
  mono "$here/stubs/SqlServerStandIn/bin/Debug/net48/SqlServerStandIn.exe" 1433 "$here/data" >"$here/data/standin.log" 2>&1 &
  started+=($!)
  for i in $(seq 30); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 1; done
fi
