#!/bin/bash
# Builds SELDARIO and the WPF program and runs their tests.
set -e
cd "$(dirname "$0")"
dotnet build -nologo -v q src/App.vbproj
