#!/usr/bin/env bash
# Builds and starts the form with start.sh, then runs the tests against the started program.
set -e
cd "$(dirname "$0")"
./start.sh
dotnet test tests/Tests.vbproj
