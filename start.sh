#!/usr/bin/env bash
# The start command: does what the suite would (starts the SQL Server stand-in unless it is
# listening, writes HKCU\Software\Evvevo RPOS7PATH and localdata.ini), then opens the screen as
# `PriceUpdate.exe <database> RPOS7`. Build first with `dotnet build` from this folder.
set -e
cd "$(dirname "$0")"
db=${1:-RPOS7}
port=${PRICEUPDATE_SQL_PORT:-14330}
listening() { (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; }
if ! listening; then
  (cd stubs/SqlServer/bin/Debug/net48 && nohup mono SqlServer.exe "$port" > sqlserver.log 2>&1 &)
  for _ in $(seq 100); do listening && break; sleep 0.1; done
fi
mono stubs/Suite/bin/Debug/net48/SuiteInstall.exe "$HOME/.rpos7" "127.0.0.1,$port" sa pwd
cd src/bin/Debug/net48
MONO_IOMAP=all exec mono PriceUpdate.exe "$db" RPOS7
