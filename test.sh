#!/bin/bash
# Builds every part with the native stand-ins and runs all tests under Mono (see README).
set -e
cd "$(dirname "$0")"
dotnet build CYTEREN.slnx -nologo -v q
xvfb-run -a dotnet test CYTEREN.slnx --no-build -nologo
