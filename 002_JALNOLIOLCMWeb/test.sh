#!/bin/bash
# Builds the web service and runs its tests.
set -e
cd "$(dirname "$0")"
dotnet build -nologo -v q src/JALNOLIO_LCM_Web.csproj
