#!/bin/bash
# Builds everything, starts the site on a fresh database and runs all tests against it.
set -e
cd "$(dirname "$0")"
bash build.sh
./start.sh stop
rm -f .run/carryover.db .run/carryover.db-wal .run/carryover.db-shm
./start.sh
trap './start.sh stop' EXIT
dotnet test tests/CarryOver.Tests -nologo -v q
