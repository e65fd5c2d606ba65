#!/bin/sh
# Loads the database anew, builds everything and runs all the tests under Mono.
set -e
cd "$(dirname "$0")"
db/setup.sh
dotnet build -v q -nologo OBRIVIA.slnx
export MONO_IOMAP=all
mono tests/bin/Debug/net48/ProcessTests.exe --settings test.runsettings
mono 003_OBRIVIATesting/src/bin/Debug/net48/OBRIVIATesting.exe --settings test.runsettings
