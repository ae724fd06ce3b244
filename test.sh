#!/bin/bash
# Builds every part with the native stand-ins and runs all tests under Mono (see README).
set -e
cd "$(dirname "$0")"
gcc -shared -fPIC -O2 -o stubs/serial/libptyshim.so stubs/serial/ptyshim.c -ldl
dotnet build CYTEREN.slnx -nologo -v q -clp:ErrorsOnly
LD_PRELOAD="$PWD/stubs/serial/libptyshim.so" xvfb-run -a dotnet test CYTEREN.slnx --no-build -nologo
