#!/bin/bash
# Builds SELDARIO and the WPF program and runs their tests.
set -e
cd "$(dirname "$0")"

# --- SELDARIO: build, then its tests under Mono (DISPLAY is set by the root test.sh); the tests start
# SELDARIO.exe from src/SELDARIO/bin/Debug/net48 as the LCM service does.
dotnet build -nologo -v q ../stubs/DeviceStandIn/DeviceStandIn.csproj
dotnet build -nologo -v q tests/SELDARIO.Tests/SELDARIO.Tests.csproj
mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/SELDARIO.Tests/bin/Debug/net48/SELDARIO.Tests.dll -noshadow

# --- AnalogAnzeige (Visual Basic WPF): builds here, runs on Windows.
dotnet build -nologo -v q src/App.vbproj
