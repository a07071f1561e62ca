#!/usr/bin/env bash
# Creates the `common` database and a company database (default galrevex) on the MariaDB named by
# ERP_DB_HOST / ERP_DB_PORT / ERP_DB_USER / ERP_DB_PASSWORD (127.0.0.1 / 3306 / root / empty) and loads
# database/common/ and database/company/: tables first, then procedures/, one file each. Idempotent.
# Each file runs after `SET @company := '<company>'`, which the common seed reads.
set -euo pipefail
company="${1:-galrevex}"
here="$(cd "$(dirname "$0")" && pwd)"
db() {
  MYSQL_PWD="${ERP_DB_PASSWORD:-}" mariadb --protocol=tcp -h "${ERP_DB_HOST:-127.0.0.1}" -P "${ERP_DB_PORT:-3306}" \
    -u "${ERP_DB_USER:-root}" "$@"
}
load() { # database folder
  local f
  for f in $(find "$2" -name '*.sql' -not -path '*/procedures/*' 2>/dev/null | sort) \
           $(find "$2/procedures" -name '*.sql' 2>/dev/null | sort); do
    { printf "SET @company := '%s';\n" "${company//\'/\'\'}"; cat "$f"; } | db "$1" \
      || { echo "install.sh: $f failed" >&2; exit 1; }
  done
}
db -e "CREATE DATABASE IF NOT EXISTS common CHARACTER SET utf8mb4; CREATE DATABASE IF NOT EXISTS \`$company\` CHARACTER SET utf8mb4;"
load common "$here/common"
load "$company" "$here/company"
