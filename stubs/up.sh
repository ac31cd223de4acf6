#!/usr/bin/env bash
# Starts the stand-ins of stubs/ on this machine and installs the program's settings:
#  - the SQL Server stand-in (stubs/sqlserver) on 127.0.0.1:1433, with the databases CalbeNorHR and
#    MicrosoftDataBase made from db/ the first time (their files in sqldata/);
#  - the LINE Notify stand-in (stubs/linenotify) on 127.0.0.1:5088, logging to linenotify.log;
#  - HKLM\Software\Tiger\ZKPlus in Mono's registry, from stubs/registry/values.xml.
# A stand-in already listening on its port is left running.
set -e
cd "$(dirname "$0")/.."
dotnet build -nologo -v q stubs/sqlserver >/dev/null
dotnet build -nologo -v q stubs/linenotify >/dev/null
SQL="dotnet stubs/sqlserver/bin/Debug/net10.0/sqlserver-standin.dll"
up() { (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }
if ! up 1433; then
  [ -f sqldata/CalbeNorHR.db ] || $SQL run --data sqldata -d CalbeNorHR -i db/schema.sql
  [ -f sqldata/MicrosoftDataBase.db ] || $SQL run --data sqldata -d MicrosoftDataBase -i db/MicrosoftDataBase.sql
  nohup $SQL serve --port 1433 --data sqldata > sqlserver.log 2>&1 &
fi
if ! up 5088; then
  nohup dotnet stubs/linenotify/bin/Debug/net10.0/linenotify.dll --port 5088 --log linenotify.log > /dev/null 2>&1 &
fi
for i in $(seq 60); do up 1433 && up 5088 && break; sleep 0.5; done
up 1433 && up 5088
REG=/etc/mono/registry/LocalMachine/software/tiger/zkplus
mkdir -p $REG && cp stubs/registry/values.xml $REG/values.xml
