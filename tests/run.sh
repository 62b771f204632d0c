#!/bin/bash
# Builds Prime Setup, the device stand-in and the tests, then runs the tests under Mono on an X
# display (xvfb-run when none is set) with the Mono config that opens the stand-in's port.
set -e
cd "$(dirname "$0")/.."
[ -n "$DISPLAY" ] || exec xvfb-run -a bash "$0" "$@"
dotnet build tests/PrimeSetup.Tests.vbproj -nologo -v q
bash stubs/device.sh
cd tests/bin/Debug/net48
MONO_CONFIG=../../../../stubs/pty-mono.config mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" PrimeSetup.Tests.dll -parallel none "$@"
