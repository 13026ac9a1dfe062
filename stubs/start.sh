#!/usr/bin/env bash
# Starts the updater on a stand-in line: socat joins two pseudo-terminals, the transmitter
# stand-in serves one end and registers the other as its port, and the updater runs with
# LD_PRELOAD and MONO_REGISTRY_PATH set. The stand-ins stop when the updater ends.
# Usage: stubs/start.sh MODEL CODES [broken]   MODEL 1 or 2, CODES e.g. 49 or 49,50,51
set -eu
cd "$(dirname "$0")/.."
dotnet build src -c Release -v q -nologo
dotnet build stubs -c Release -v q -nologo
gcc -shared -fPIC -o stubs/libptyioctl.so stubs/ptyioctl.c -ldl
line=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$line"' EXIT
socat pty,raw,echo=0,link="$line/transmitter" pty,raw,echo=0,link="$line/updater" &
while [ ! -e "$line/updater" ]; do sleep 0.1; done
export LD_PRELOAD=$PWD/stubs/libptyioctl.so MONO_REGISTRY_PATH=$line/registry
mono stubs/bin/Release/net48/TransmitterStandIn.exe "$1" "$line/transmitter" "$line/updater" "$2" "${3:-}" &
while [ ! -e "$line/registry" ]; do sleep 0.1; done
mono src/bin/Release/net48/DWTB01NUpdaterforUser.exe
