#!/usr/bin/env bash
# Builds and starts the service, runs the tests in tests/, and stops what it started.
set -e
cd "$(dirname "$0")"
trap 'bash start.sh stop' EXIT
bash start.sh
dotnet test tests/Tests.vbproj
