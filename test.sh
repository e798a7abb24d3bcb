#!/usr/bin/env bash
# Builds every part and runs all the tests. Starts MariaDB when it is not running and loads the
# Oracle stand-in's schema afresh; starts Xvfb when no DISPLAY is set.
set -euo pipefail
cd "$(dirname "$0")"
pgrep -x mariadbd >/dev/null || service mariadb start
mysql < stubs/oracle-schema.sql
export ORACLE_STANDIN="${ORACLE_STANDIN:-Server=localhost;User ID=odp}"
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1024x768x24 >/dev/null 2>&1 &
  trap 'kill $!' EXIT
  export DISPLAY=:97
fi
dotnet test Parts.slnx
