#!/bin/sh
# Creates remote.db beside this file from the department schema and starts the sync server.
cd "$(dirname "$0")"
sqlite3 remote.db < "$ASANY9/department.sql"
"$ASANY9/win32/dbmlsrv9" -c dsn=test_consol -zu+ -za -vn &
