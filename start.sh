#!/bin/sh
# Loads the database anew, builds the program, starts the SQL Server stand-in and the host's
# example, which reads one process call a line on standard input.
set -e
cd "$(dirname "$0")"
db/setup.sh
dotnet build -v q -nologo example/example.csproj >&2
dotnet build -v q -nologo stubs/SqlServer/SqlServer.csproj >&2
export MONO_IOMAP=all
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe > stubs/SqlServer/bin/listening &
trap "kill $!" EXIT
for i in $(seq 50); do [ -s stubs/SqlServer/bin/listening ] && break; sleep 0.2; done
mono example/bin/Debug/net48/example.exe
