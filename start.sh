#!/bin/bash
# Starts DKLoader with its stand-ins: the Datakey server stand-in on 127.0.0.1:8088 with its sample
# release, the Windows CE device stand-in, and the sample Mobile.P12 beside the program.
set -e
cd "$(dirname "$0")"
stubs/device/build
dotnet build stubs/DatakeyServer -nologo -v q -clp:ErrorsOnly
dotnet build src/DKLoader -nologo -v q -clp:ErrorsOnly
app=src/DKLoader/bin/Debug/net48
cp stubs/DatakeyServer/release/Mobile.P12 "$app/"
# The sample release's device paths lie under \tmp\DKDevice; its CAB is installed by \windows\wceload.exe.
mkdir -p /tmp/DKDevice
[ -x /windows/wceload.exe ] || install -D stubs/device/wceload.exe /windows/wceload.exe || echo "put stubs/device/wceload.exe at /windows/wceload.exe to install CABs"
mono stubs/DatakeyServer/bin/Debug/net48/DatakeyServer.exe 8088 stubs/DatakeyServer/release &
trap "kill $!" EXIT
export MONO_IOMAP=all LD_LIBRARY_PATH="$PWD/stubs/device/lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
if [ -n "$DISPLAY" ]; then mono "$app/DKLoader.exe"; else xvfb-run -a mono "$app/DKLoader.exe"; fi
