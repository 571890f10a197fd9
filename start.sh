#!/usr/bin/env bash
# Builds and starts the site on 127.0.0.1: the SQL Server stand-in (stubs/SqlServer, database in run/),
# mono-fastcgi-server4 serving site/, and nginx in front of it. Ctrl-C ends all three.
# DB names the database file (run/site.db by default); a new one gets src/schema.sql.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/App.vbproj -nologo -v:q
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v:q -o run/stand-in
mkdir -p run
trap 'kill $(jobs -p) 2>/dev/null' EXIT
dotnet run/stand-in/SqlServer.dll 14330 "${DB:-run/site.db}" src/schema.sql &
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$PWD/site" /socket=tcp:127.0.0.1:9000 &
nginx -p "$PWD/" -c nginx.conf &
echo "Site: http://127.0.0.1:8080/admin/CompanyVideosedit.aspx"
wait -n
