#!/usr/bin/env bash
# Starts the program: the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:1433, with a database
# made from 001_DataFormWApp/src/Employees.sql when none exists yet; fastcgi-mono-server4 on the
# web root 001_DataFormWApp/src; nginx on 127.0.0.1:8080 in front of it. Ctrl+C stops all three.
# DATAFORM_DB names another database file; DATAFORM_APPS adds applications (vpath:folder,...).
set -euo pipefail
cd "$(dirname "$0")"
here=$PWD
mkdir -p .run/tmp
server=stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll
[ -f 001_DataFormWApp/src/bin/DataFormWApp.dll ] && [ -f "$server" ] || dotnet build
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait' EXIT
trap 'exit 0' INT TERM
dotnet "$server" --db "${DATAFORM_DB:-.run/Northwind.db}" --init 001_DataFormWApp/src/Employees.sql > .run/sqlserver.log 2>&1 &
pids+=($!)
fastcgi-mono-server4 /applications=/:"$here/001_DataFormWApp/src${DATAFORM_APPS:+,$DATAFORM_APPS}" /socket=tcp:127.0.0.1:9000 > .run/fastcgi.log 2>&1 &
pids+=($!)
nginx -p "$here/.run/" -c "$here/nginx.conf" -g 'daemon off;' &
pids+=($!)
echo "Open http://127.0.0.1:8080/DataForm.aspx (logs in .run/; Ctrl+C stops)"
wait -n
