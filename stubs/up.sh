#!/usr/bin/env bash
# Brings up the stand-ins on this machine: PostgreSQL with the WMS database stand-in (wms.sql,
# loaded when missing), the TDS stand-in for SQL Server on 127.0.0.1:1433 and Debian's aiosmtpd
# as the SMTP server on 127.0.0.1:8025, delivering to the Maildir /var/lib/adservernet/mail.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
var=/var/lib/adservernet
mkdir -p "$var/data" "$var/log"

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_for() { for _ in $(seq 60); do listening "$1" && return 0; sleep 1; done; echo "nothing on port $1" >&2; return 1; }

service postgresql start
wait_for 5432
if [ -z "$(runuser -u postgres -- psql -tAc "SELECT 1 FROM pg_database WHERE datname = 'wms'")" ]; then
    runuser -u postgres -- psql -v ON_ERROR_STOP=1 -c "CREATE ROLE wms LOGIN PASSWORD 'DB_PASSWORD'"
    runuser -u postgres -- createdb -O wms wms
    PGPASSWORD=DB_PASSWORD psql -q -h 127.0.0.1 -U wms -d wms -v ON_ERROR_STOP=1 -f "$here/wms.sql"
fi

if ! listening 1433; then
    dotnet build "$here/TdsServer.vbproj" -o "$here/bin/out" -nologo -v q
    nohup mono "$here/bin/out/TdsServer.exe" 127.0.0.1 1433 127.0.0.1 > "$var/log/tds.log" 2>&1 &
    wait_for 1433
fi

if ! listening 8025; then
    nohup /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:8025 -c aiosmtpd.handlers.Mailbox "$var/mail" > "$var/log/smtp.log" 2>&1 &
    wait_for 8025
fi
