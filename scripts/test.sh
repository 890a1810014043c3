#!/usr/bin/env bash
# Builds library, stubs, SQL Server stand-in, example and tests, then runs the tests under Mono
# in a virtual X display. The runner is started from the tests' folder, so that the program
# folder (Application.StartupPath) holds the library's vorlagen as it does beside a host.
set -eu
cd "$(dirname "$0")/.."
dotnet build KommAuspraegung.sln
out=tests/KommAuspraegung.Tests/bin/Debug/net48
cp "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/* "$out"/
export MONO_IOMAP=all
xvfb-run -a mono "$out/xunit.console.exe" "$out/KommAuspraegung.Tests.dll" "$@"
