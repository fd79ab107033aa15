#!/usr/bin/env bash
# Builds everything and runs all tests under an X display, with the Windows stand-in on LD_LIBRARY_PATH.
set -eu
cd "$(dirname "$0")/.."
dotnet build Capture.slnx -nologo -v q -clp:ErrorsOnly
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
export LD_LIBRARY_PATH="$PWD/bin" MONO_IOMAP=all
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
  bin/Tests.dll -noappdomain -parallel none
