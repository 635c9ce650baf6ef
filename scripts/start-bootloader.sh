#!/usr/bin/env bash
# Starts the bootloader program (001) against the device stand-in: a socat pty pair for the port,
# the device stand-in (stubs/DeviceStandIn) on its device end and the program on the other, through
# the serial port stand-in (stubs/OpenNETCF, OPENNETCF_COM7) or the USB stand-in (stubs/WinUSBNet,
# WINUSBNET_DEVICE), with the CommPort setting naming the port. The stand-in prints each frame.
#     bash scripts/start-bootloader.sh [port]     port: "COM 7" (the default) or "USB"; "None" asks
set -euo pipefail
cd "$(dirname "$0")/.."
port=${1:-COM 7}
bus=${BUS:-/tmp/bus}
export MONO_REGISTRY_PATH=${MONO_REGISTRY_PATH:-/tmp/registry}
for project in Bootloader/src stubs/DeviceStandIn examples/SingletonsExample; do dotnet build -nologo -v q "$project" > /dev/null; done
mkdir -p "$bus"
socat pty,raw,echo=0,link="$bus/com7" pty,raw,echo=0,link="$bus/com7-device" & com=$!
socat pty,raw,echo=0,link="$bus/usb" pty,raw,echo=0,link="$bus/usb-device" & usb=$!
sleep 1
mono stubs/DeviceStandIn/bin/Debug/net48/DeviceStandIn.exe "$bus/com7-device" "$bus/usb-device" & standin=$!
trap 'kill $standin $com $usb' EXIT
export OPENNETCF_COM7=$bus/com7 WINUSBNET_DEVICE=$bus/usb
mono examples/SingletonsExample/bin/Debug/net48/SingletonsExample.exe CommPort "$port" > /dev/null
mono Bootloader/src/bin/Debug/net48/Bootloader.exe
