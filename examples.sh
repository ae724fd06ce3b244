#!/bin/bash
# Runs the example of each library with its stand-ins (after ./test.sh has built everything).
set -e
cd "$(dirname "$0")"

echo "== CYTERENNCF (MifareReader on the reader stand-in at COM7:)"
python3 stubs/serial/reader.py COM7: </dev/null & sleep 1
LD_PRELOAD="$PWD/stubs/serial/libptyshim.so" xvfb-run -a mono examples/CYTERENNCF.Example/bin/Debug/net48/CYTERENNCF.Example.exe COM7
kill $!

echo "== CYTERENNCFNetwork (clsNetworkAdapters and modHPiPAQ on the network stand-ins, low-address Mono host)"
GLIBC_TUNABLES=glibc.malloc.arena_max=1 LD_LIBRARY_PATH="$PWD/stubs/network" stubs/network/bin/mono examples/CYTERENNCFNetwork.Example/bin/Debug/net48/CYTERENNCFNetwork.Example.exe

echo "== VELVEVO (the binding on the stand-in SDK library)"
LD_LIBRARY_PATH="$PWD/stubs/velvevo" mono examples/VELVEVO.Example/bin/Debug/net48/VELVEVO.Example.exe
