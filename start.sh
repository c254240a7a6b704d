#!/usr/bin/env bash
# Starts the built program under the display in $DISPLAY, against the PostgreSQL database named in
# the cfg beside the exe (made from stubs/*.sql when missing) and the store folder $BACKOFFICESTORAGE
# (default: store/ here), with stubs/ on PATH for cscript.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
bin="$here/src/bin/Debug/net48"
cfg="$bin/wbExchSyncServiceTmp.cfg"
export PGHOST=127.0.0.1 PGUSER=postgres PGPASSWORD=${PGPASSWORD:-postgres} PGCLIENTENCODING=UTF8
db=$(sed -n 's/^WbDbConnStr=.*Database=\([^;]*\).*/\1/p' "$cfg" | head -1)
if [ -z "$(psql -d postgres -tAc "SELECT 1 FROM pg_database WHERE datname = '$db'")" ]; then
  psql -d postgres -qc "CREATE DATABASE \"$db\" TEMPLATE template0 ENCODING 'UTF8'"
  cat "$here"/stubs/*.sql | psql -d "$db" -q -v ON_ERROR_STOP=1
fi
export BACKOFFICESTORAGE=${BACKOFFICESTORAGE:-$here/store}
mkdir -p "$BACKOFFICESTORAGE"
sed -i "s|^CDOLibrary=.*|CDOLibrary=$bin/Stubs.dll|" "$cfg"
export PATH="$here/stubs:$PATH"
cd /
exec mono "$bin/wbExchSyncServiceTmp.exe"
