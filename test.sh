#!/bin/bash
# Builds every part with the native stand-ins and runs all tests under Mono (see README).
set -e
cd "$(dirname "$0")"
gcc -shared -fPIC -O2 -o stubs/serial/libptyshim.so stubs/serial/ptyshim.c -ldl
for lib in coredll ipaqutil Iphlpapi; do
    gcc -shared -fPIC -O2 -o stubs/network/lib$lib.so stubs/network/$lib.c -ldl
done
# The Mono host whose heap lies below 2^31 (clsNetworkAdapters needs 32-bit addresses); dotnet test
# starts the test hosts with the first mono on PATH.
mkdir -p stubs/network/bin
gcc -no-pie -O2 -o stubs/network/bin/mono stubs/network/mono-lowmem.c -lmonosgen-2.0
gcc -shared -fPIC -O2 -fvisibility=hidden -o stubs/velvevo/libVELVEVO.so stubs/velvevo/velvevo.c
dotnet build CYTEREN.slnx -nologo -v q -clp:ErrorsOnly
out="$(mktemp)"
set +e
PATH="$PWD/stubs/network/bin:$PATH" GLIBC_TUNABLES=glibc.malloc.arena_max=1 \
    LD_LIBRARY_PATH="$PWD/stubs/network:$PWD/stubs/velvevo" LD_PRELOAD="$PWD/stubs/serial/libptyshim.so" \
    xvfb-run -a dotnet test CYTEREN.slnx --no-build -nologo 2>&1 | tee "$out"
status=${PIPESTATUS[0]}
set -e
# One closing line for all test assemblies; a test run aborted by a crashed test host counts as a failure.
echo "$(grep -o 'Passed: *[0-9]*' "$out" | awk '{s += $2} END {print s + 0}') passed, $(grep -o 'Failed: *[0-9]*\|Test Run Aborted' "$out" | awk '{s += /Aborted/ ? 1 : $2} END {print s + 0}') failed"
rm -f "$out"
exit $status
