#!/usr/bin/env bash
# Starts the SQL Server and mail stand-ins from stubs/ on 127.0.0.1, runs the example against
# them and stops them. The mail that the import sends is left in the printed folder.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
for p in stubs/SqlStandIn stubs/SmtpStandIn example; do dotnet build "$p" -nologo -v q >/dev/null; done
work=$(mktemp -d)
mono stubs/SqlStandIn/bin/Debug/net48/SqlStandIn.exe 14330 "$work/data" IToothEDI=src/Database/IToothEDI.sql db_iTooth_Prod=src/Database/db_iTooth_Prod.sql >/dev/null &
sql=$!
mono stubs/SmtpStandIn/bin/Debug/net48/SmtpStandIn.exe 2525 "$work/mail" >/dev/null &
smtp=$!
trap 'kill $sql $smtp 2>/dev/null' EXIT
for port in 14330 2525; do
  for _ in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
mono example/bin/Debug/net48/Example.exe "$work"
echo "Report mail: $(ls "$work"/mail/*.eml)"
