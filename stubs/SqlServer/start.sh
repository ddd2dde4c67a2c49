#!/usr/bin/env bash
# Stand-in for SQL Server: starts PostgreSQL, loads the database (SqlServer.sql, then db/*.sql)
# and starts the TDS listener in the background, then waits until it accepts connections.
# Settings: SQLSERVER_PORT (1433), SQLSERVER_DB (fidelity).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${SQLSERVER_PORT:-1433}
db=${SQLSERVER_DB:-fidelity}

if ! pg_lsclusters -h | grep -q online; then
  # a socket lock left by a server that no longer runs stops the start when its process id has
  # since gone to another process
  rm -f /var/run/postgresql/.s.PGSQL.*.lock
  pg_ctlcluster 15 main start
fi
until pg_isready -q; do sleep 0.5; done
su postgres -c "psql -qtAc \"SELECT 1 FROM pg_roles WHERE rolname = '$(whoami)'\"" | grep -q 1 ||
  su postgres -c "createuser --superuser $(whoami)"

# the stand-in that this script started before is stopped, by the process id it wrote, so that it
# holds no database in use
pidfile="$here/bin/sqlserver.pid"
if [ -f "$pidfile" ]; then
  pid=$(cat "$pidfile")
  if ps -p "$pid" -o args= | grep -q SqlServer.dll; then
    kill "$pid"
    while kill -0 "$pid" 2>/dev/null; do sleep 0.1; done
  fi
  rm -f "$pidfile"
fi
dropdb --if-exists "$db"
createdb "$db"
sqlfiles=()
for f in "$here/SqlServer.sql" "$here"/../../db/*.sql; do
  [ -f "$f" ] && psql -q -v ON_ERROR_STOP=1 -d "$db" -f "$f" && sqlfiles+=("$f")
done

dotnet build -v q -nologo -o "$here/bin/out" "$here/SqlServer.vbproj"
SQLSERVER_PORT=$port SQLSERVER_PG="Host=/var/run/postgresql;Username=$(whoami);Database=$db" \
  SQLSERVER_SQL=$(IFS=:; echo "${sqlfiles[*]}") nohup dotnet "$here/bin/out/SqlServer.dll" > "$here/bin/sqlserver.log" 2>&1 &
echo $! > "$pidfile"
for i in $(seq 120); do
  (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break
  [ "$i" = 120 ] && { cat "$here/bin/sqlserver.log"; exit 1; }
  sleep 0.5
done
echo "SQL Server stand-in on 127.0.0.1:$port, database $db"
