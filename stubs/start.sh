#!/usr/bin/env bash
# Starts what the programs and the tests need in place of SQL Server: a private PostgreSQL cluster
# with the database pubs (from WindowsApplication1/pubs.sql) and the stand-in in SqlServer/, which
# listens on localhost port 1433. Does nothing when all is already up.
set -e
here=$(cd "$(dirname "$0")" && pwd)
export PGHOST=127.0.0.1 PGPORT=54329 PGUSER=postgres
(exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && exit 0
data=/tmp/backend-postgres
bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
if [ ! -d $data ]; then
    install -d -o postgres $data
    su postgres -c "$bin/initdb -D $data -U postgres -A trust" >/dev/null
fi
if ! su postgres -c "$bin/pg_ctl -D $data status" >/dev/null; then
    su postgres -c "$bin/pg_ctl -D $data -l $data.log -w -o '-p $PGPORT -k /tmp -c listen_addresses=127.0.0.1' start" >/dev/null
    psql -qtc "SELECT 1 FROM pg_database WHERE datname = 'pubs'" | grep -q 1 || createdb pubs
    PGOPTIONS="-c client_min_messages=warning" psql -q -d pubs -f "$here/../WindowsApplication1/pubs.sql"
fi
dotnet build -v q -nologo "$here/SqlServer" >/dev/null
nohup dotnet "$here/SqlServer/bin/Debug/net10.0/SqlServer.dll" >/tmp/backend-sqlserver.log 2>&1 &
for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && exit 0; sleep 0.2; done
echo "the SQL Server stand-in did not start: see /tmp/backend-sqlserver.log" >&2
exit 1
