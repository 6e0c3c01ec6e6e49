#!/usr/bin/env bash
# Builds every project and runs the tests of both programs under Mono.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Security.slnx
packages="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')"
# No display: a message box that a broken run would show fails the test instead of waiting for a click.
env -u DISPLAY MONO_IOMAP=all mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    001_EETXP/tests/bin/Debug/net48/EETXP.Tests.dll 002_UCTOEET/tests/bin/Debug/net48/UCTOEET.Tests.dll
