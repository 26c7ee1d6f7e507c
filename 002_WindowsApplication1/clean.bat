#!/bin/sh
# Stops the sync server and removes remote.db beside this file.
cd "$(dirname "$0")"
"$ASANY9/win32/dbmlstop"
rm -f remote.db
