#!/bin/bash
# Builds every part with the native stand-ins and runs all tests under Mono (see README).
set -e
cd "$(dirname "$0")"
gcc -shared -fPIC -O2 -o stubs/serial/libptyshim.so stubs/serial/ptyshim.c -ldl
for lib in coredll ipaqutil; do
    gcc -shared -fPIC -O2 -o stubs/network/lib$lib.so stubs/network/$lib.c -ldl
done
gcc -shared -fPIC -O2 -fvisibility=hidden -o stubs/velvevo/libVELVEVO.so stubs/velvevo/velvevo.c
dotnet build CYTEREN.slnx -nologo -v q -clp:ErrorsOnly
out="$(mktemp)"
set +e
LD_LIBRARY_PATH="$PWD/stubs/network:$PWD/stubs/velvevo" LD_PRELOAD="$PWD/stubs/serial/libptyshim.so" \
    xvfb-run -a dotnet test CYTEREN.slnx --no-build -nologo 2>&1 | tee "$out"
status=${PIPESTATUS[0]}
set -e
# One closing line for all test assemblies.
echo "$(grep -o 'Passed: *[0-9]*' "$out" | awk '{s += $2} END {print s + 0}') passed, $(grep -o 'Failed: *[0-9]*' "$out" | awk '{s += $2} END {print s + 0}') failed"
rm -f "$out"
exit $status
