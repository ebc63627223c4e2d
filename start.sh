#!/usr/bin/env bash
# Builds EtherCanConfig and its stand-in devices, starts the stand-ins, then the program (under
# Mono) with its connect dialog. Answer the dialog with:
#   Modbus/Tcp-Can  IP 127.0.0.1
#   CANet           IP 127.0.0.2
#   CANREC          COM1
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/EtherCanConfig.vbproj -v q -nologo >/dev/null
dotnet build stubs/DeviceStubs.vbproj -v q -nologo >/dev/null
gcc -shared -fPIC -o stubs/ptyshim.so stubs/ptyshim.c -ldl
stubs=stubs/bin/Debug/net48/DeviceStubs.exe
pids=()
trap 'kill "${pids[@]}" 2>/dev/null' EXIT
mono $stubs gateway ip=127.0.0.1 mode=${GATEWAY_MODE:-2} & pids+=($!)
mono $stubs canet ip=127.0.0.2 mode=${CANET_MODE:-2} & pids+=($!)
mono $stubs canrec com=1 dir=src/bin/Debug/net48 mode=${CANREC_MODE:-2} ver=${CANREC_VER:-301} & pids+=($!)
export MONO_IOMAP=all
export LD_PRELOAD=$PWD/stubs/ptyshim.so
cd src/bin/Debug/net48
mono EtherCanConfig.exe
