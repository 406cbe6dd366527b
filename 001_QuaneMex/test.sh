#!/bin/bash
# Builds QuaneMex and runs its tests under Mono (DISPLAY is set by the root test.sh); -noshadow keeps
# the assemblies beside their .exe.config and the Windows API stand-in libwinapi.so.
set -e
cd "$(dirname "$0")"
dotnet build -nologo -v q tests/QuaneMex.Tests.csproj
mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/QuaneMex.Tests.dll -noshadow
