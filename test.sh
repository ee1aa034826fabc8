#!/usr/bin/env bash
# Builds and runs every test, with MariaDB, the SQL Server stand-in and Xvfb started first.
set -e
source "$(dirname "$0")/services.sh"
xvfb-run -a dotnet test "$here/tests/DrameVik.Tests"
