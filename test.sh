#!/bin/sh
# Loads the database anew, builds everything, starts the SQL Server stand-in and runs all the
# tests under Mono.
set -e
cd "$(dirname "$0")"
db/setup.sh
dotnet build -v q -nologo OBRIVIA.slnx
export MONO_IOMAP=all
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe > stubs/SqlServer/bin/listening &
trap "kill $!" EXIT
for i in $(seq 50); do [ -s stubs/SqlServer/bin/listening ] && break; sleep 0.2; done
mono tests/bin/Debug/net48/ProcessTests.exe --settings test.runsettings
mono OBRIVIA.Testing/bin/Debug/net48/OBRIVIATesting.exe --settings test.runsettings
