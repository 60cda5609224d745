#!/usr/bin/env bash
# Builds, starts the stand-ins and runs the tests under Mono; exits non-zero when a test fails.
set -e
cd "$(dirname "$0")/.."
bash stubs/standins.sh
dotnet build tests/EvneVex.Tests.vbproj -nologo -v q
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Debug/net48/EvneVex.Tests.dll -noshadow -appdomains denied
