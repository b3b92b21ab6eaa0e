#!/usr/bin/env bash
# Makes a new data file: drops the PostgreSQL database behind catalog <Catalog> if it exists, then creates it
# from sql/schema.sql through the SQL Server stand-in's script mode.
# Settings (environment): BQ_PG_CLUSTER (main), BQ_PG (the stand-in's PostgreSQL login), as in run/services.sh.
set -eu
[ $# -eq 1 ] || { echo "usage: $0 <Catalog>" >&2; exit 2; }
top=$(cd "$(dirname "$0")/.." && pwd)
catalog=$1
pgport=$(pg_lsclusters -h 2>/dev/null | awk -v c="${BQ_PG_CLUSTER:-main}" '$2==c {print $3}')
export BQ_PG=${BQ_PG:-"Host=127.0.0.1;Port=${pgport:-5432};Username=postgres;Password=postgres"}
pg() { echo "$BQ_PG" | tr ';' '\n' | sed -n "s/^ *$1 *= *//Ip" | head -1; }
export PGHOST=$(pg Host) PGPORT=$(pg Port) PGUSER=$(pg Username) PGPASSWORD=$(pg Password)
export PGPORT=${PGPORT:-5432} PGDATABASE=postgres
for db in $(psql -Atqc "SELECT datname FROM pg_database WHERE lower(datname) = lower('$catalog')"); do
  psql -qc "DROP DATABASE \"$db\" WITH (FORCE)"
done
dotnet "$top/stubs/SqlServer/bin/SqlServer.dll" --script "$catalog" "$top/sql/schema.sql"
