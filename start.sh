#!/usr/bin/env bash
# Builds EtherCanConfig and starts it (under Mono) with its connect dialog.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/EtherCanConfig.vbproj -v q -nologo >/dev/null
export MONO_IOMAP=all
cd src/bin/Debug/net48
exec mono EtherCanConfig.exe
