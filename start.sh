#!/usr/bin/env bash
# Starts DrameVik with the README's example ready: MariaDB and the SQL Server stand-in (services.sh),
# the example's source table (MariaDB) and target table (stand-in), and its settings beside the
# executable. Arguments go to DrameVik.exe (AutoStart=True, AutoClose=True).
set -e
source "$(dirname "$0")/services.sh"
dotnet build "$here/src" -nologo -v q
mariadb drame < "$here/example/source.sql"
sqlite3 "$here/data/Example.db" < "$here/example/target.sql"
cp "$here/example/Sinchronizations.xml" "$here/src/bin/Debug/net48/"
mono "$here/src/bin/Debug/net48/DrameVik.exe" "$@"
