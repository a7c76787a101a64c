#!/usr/bin/env bash
# Builds the stand-ins, the program and its tests, and runs all tests under Mono.
set -e
cd "$(dirname "$0")"
. stubs/env.sh
dotnet test tests/DScovery.Tests.vbproj "$@"
