#!/bin/sh
# Loads the database anew, builds the program and starts the host's example, which reads one
# process call a line on standard input.
set -e
cd "$(dirname "$0")"
db/setup.sh
dotnet build -v q -nologo example/example.csproj >&2
export MONO_IOMAP=all
mono example/bin/Debug/net48/example.exe
