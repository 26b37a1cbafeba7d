#!/usr/bin/env bash
# STAND-IN setup (not part of the program): starts PostgreSQL, makes the SQL login of the
# library's default settings (sa), creates the Optima configuration database and one company
# database from stubs/optima.sql, builds everything and starts the SQL Server stand-in
# (stubs/SqlServer) on 127.0.0.1:1433 in the background, then waits until it answers.
set -euo pipefail
cd "$(dirname "$0")/.."
read -r wersja klaster < <(pg_lsclusters -h | awk '{print $1, $2; exit}')
pg_ctlcluster "$wersja" "$klaster" status >/dev/null 2>&1 || pg_ctlcluster "$wersja" "$klaster" start
sql() { su postgres -c "PGOPTIONS=--client-min-messages=warning psql -qtA -v ON_ERROR_STOP=1 $*"; }
[ "$(sql "-c \"select 1 from pg_roles where rolname = 'sa'\"")" = 1 ] ||
  sql "-c \"create role sa login superuser password 'sa'\""
baza() { # name, configuration?
  [ "$(sql "-c \"select 1 from pg_database where datname = '$1'\"")" = 1 ] || su postgres -c "createdb -O sa $1"
  sql "-d $1 -v konfiguracja=$2" <stubs/optima.sql
}
baza CDN_KNF_Konfiguracja 1
baza CDN_001 0
sql "-d CDN_KNF_Konfiguracja -c \"insert into cdn.bazy (baz_nazwa, baz_nazwabazy) select '001 Firma demo', 'CDN_001' where not exists (select 1 from cdn.bazy)\""
dotnet build JKOPTMT940ING2KB.slnx -v q -nologo
[ -f /tmp/jk_sqlserver.pid ] && kill "$(cat /tmp/jk_sqlserver.pid)" 2>/dev/null && sleep 1 || true
nohup mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe >/tmp/jk_sqlserver.log 2>&1 &
echo $! >/tmp/jk_sqlserver.pid
for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && exit 0; sleep 0.2; done
echo "SQL Server stand-in did not start: see /tmp/jk_sqlserver.log" >&2; exit 1
