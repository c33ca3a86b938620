#!/usr/bin/env bash
# Stand-in for the USB line to the device, for this machine: builds the pty ioctl library and the
# device stand-in, makes a pseudo-terminal pair with socat (COM9 in the working folder for the
# program, DEV9 for the stand-in), starts the stand-in, runs the given command in this working
# folder with the same MONO_REGISTRY_PATH, then ends the stand-in and socat.
# Usage: bash stubs/line.sh COMMAND...   (DEVICE_VERSION and DEVICE_USB_PID choose the stand-in's)
set -u
stubs=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$stubs/bin"
gcc -shared -fPIC -o "$stubs/bin/ptyioctl.so" "$stubs/ptyioctl.c" -ldl || exit 1
dotnet build -nologo -v q "$stubs/Device/Device.vbproj" > "$stubs/bin/device-build.log" || { cat "$stubs/bin/device-build.log"; exit 1; }

export MONO_IOMAP=all LD_PRELOAD="$stubs/bin/ptyioctl.so" DEVICE_FOLDER="$PWD"
export MONO_REGISTRY_PATH=$(mktemp -d)
rm -f COM9 DEV9
socat pty,raw,echo=0,link=COM9 pty,raw,echo=0,link=DEV9 &
line=$!
for _ in $(seq 50); do [[ -e DEV9 ]] && break; sleep 0.1; done
mono "$stubs/Device/bin/Debug/net48/Device.exe" DEV9 COM9 "${DEVICE_VERSION:-1.000.121226}" "${DEVICE_USB_PID:-0825}" &
device=$!
for _ in $(seq 100); do [[ -n $(find "$MONO_REGISTRY_PATH" -path "*device parameters/values.xml") ]] && break; sleep 0.1; done

"$@"
rc=$?
kill "$device" 2>/dev/null; wait "$device" 2>/dev/null
kill "$line" 2>/dev/null; wait "$line" 2>/dev/null
rm -rf COM9 DEV9 "$MONO_REGISTRY_PATH"
exit $rc
