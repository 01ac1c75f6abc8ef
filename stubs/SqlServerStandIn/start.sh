#!/bin/bash
# Starts the SQL Server stand-in: installs and starts PostgreSQL when missing, creates the
# database corebanking from schema.sql (afresh on each start), then runs the TDS listener on
# 127.0.0.1:${STANDIN_PORT:-14330} in the background and waits until it answers.
set -e
cd "$(dirname "$0")"
SUDO=$([ "$(id -u)" = 0 ] || echo sudo)
command -v pg_ctlcluster >/dev/null || { $SUDO apt-get update -q && $SUDO apt-get install -y -q postgresql; }
CLUSTER=$(pg_lsclusters -h | head -1 | awk '{print $1" "$2}')
[ -n "$CLUSTER" ] || { V=$(ls /usr/lib/postgresql | sort -n | tail -1); $SUDO pg_createcluster $V main; CLUSTER="$V main"; }
$SUDO pg_ctlcluster $CLUSTER start >/dev/null 2>&1 || true
AS_POSTGRES=$([ "$(id -u)" = 0 ] && echo "runuser -u postgres --" || echo "sudo -u postgres")
$AS_POSTGRES psql -q -v ON_ERROR_STOP=1 <<'SQL'
drop database if exists corebanking with (force);
do $$ begin
  if not exists (select from pg_roles where rolname = 'standin') then
    create role standin login superuser password 'standin';
  end if;
end $$;
create database corebanking owner standin;
SQL
PGPASSWORD=standin psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U standin -d corebanking -f schema.sql
dotnet build -c Release -o bin/standin SqlServerStandIn.vbproj >/dev/null
if [ -f standin.pid ]; then
  OLD=$(cat standin.pid); kill $OLD 2>/dev/null || true
  while kill -0 $OLD 2>/dev/null; do sleep 0.1; done
fi
nohup dotnet bin/standin/SqlServerStandIn.dll ${STANDIN_PORT:-14330} >standin.log 2>&1 &
echo $! >standin.pid
for i in $(seq 1 50); do (echo >/dev/tcp/127.0.0.1/${STANDIN_PORT:-14330}) 2>/dev/null && exit 0; sleep 0.2; done
echo "SQL Server stand-in did not start" >&2; exit 1
