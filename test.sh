#!/usr/bin/env bash
# Builds everything and runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build PlantControlSystemPoDWebSync.slnx -nologo -v q
packages=$(dotnet nuget locals global-packages -l | sed "s/^global-packages: //")
# A zone that is not UTC, so that times stored in local time differ from UTC.
TZ=Australia/Melbourne xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/Tests.dll
