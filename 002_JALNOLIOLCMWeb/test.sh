#!/bin/bash
# Builds the web service and runs its tests (they start the built service on 127.0.0.1).
set -e
cd "$(dirname "$0")"
dotnet build -nologo -v q src/JALNOLIO_LCM_Web.csproj
dotnet test -nologo -v q tests/JALNOLIO_LCM_Web.Tests.csproj
