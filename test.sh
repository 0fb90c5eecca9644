#!/bin/bash
# Builds everything (both parts, stand-ins, tests) and runs the NUnit tests under Mono and Xvfb.
set -e
cd "$(dirname "$0")"
# The Pacific time zone under its Windows name (stubs/tz), for GetBuildDate.
export TZDIR="$PWD/stubs/tz"
dotnet build OrdenesCompra.slnx -nologo -v q -clp:ErrorsOnly
runner=$(ls -d ~/.nuget/packages/nunit.consolerunner/3.16.3/tools)/nunit3-console.exe
xvfb-run -a -s "-screen 0 1024x768x24" mono "$runner" tests/bin/Debug/net48/Tests.dll --noresult --work=tests/bin "$@"
