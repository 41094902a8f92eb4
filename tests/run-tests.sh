#!/usr/bin/env bash
# Builds the library and its tests, makes sure MariaDB is up with the test user, runs the tests under Mono
# and ends with the line "N passed, N failed".
# Settings: POS_DB_HOST (127.0.0.1), POS_DB_USER (pos), POS_DB_PASSWORD (pos).
set -euo pipefail
cd "$(dirname "$0")/.."
export POS_DB_HOST="${POS_DB_HOST:-127.0.0.1}" POS_DB_USER="${POS_DB_USER:-pos}" POS_DB_PASSWORD="${POS_DB_PASSWORD:-pos}"

if ! mariadb-admin ping >/dev/null 2>&1; then
  service mariadb start
fi
if ! mariadb -h "$POS_DB_HOST" -u "$POS_DB_USER" -p"$POS_DB_PASSWORD" -e "SELECT 1" >/dev/null 2>&1; then
  mariadb -e "CREATE USER IF NOT EXISTS '$POS_DB_USER'@'localhost' IDENTIFIED BY '$POS_DB_PASSWORD';
              CREATE USER IF NOT EXISTS '$POS_DB_USER'@'127.0.0.1' IDENTIFIED BY '$POS_DB_PASSWORD';
              GRANT ALL ON *.* TO '$POS_DB_USER'@'localhost'; GRANT ALL ON *.* TO '$POS_DB_USER'@'127.0.0.1';"
fi

dotnet build tests/pRoMiSeManageDataClass.Tests.vbproj -nologo -v q -clp:ErrorsOnly

runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
result=$(mktemp --suffix .xml)
status=0
xvfb-run -a mono "$runner" tests/bin/Debug/net48/pRoMiSeManageDataClass.Tests.dll -parallel none -xml "$result" "$@" || status=$?
python3 - "$result" <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find("assembly")
print(f"{a.get('passed')} passed, {a.get('failed')} failed")
PY
exit $status
