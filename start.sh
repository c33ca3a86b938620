#!/usr/bin/env bash
# Builds WelroLia and starts it under Mono in run/, with the device stand-in on the line.
# Usage: bash start.sh [USB PID of the stand-in, 0825 unless given]
set -e
cd "$(dirname "$0")"
dotnet build -nologo -v q src/WelroLia.vbproj
mkdir -p run
cd run
DEVICE_USB_PID=${1:-0825} exec bash ../stubs/line.sh mono ../src/bin/Debug/net48/WelroLia.exe
