#!/bin/sh
# Starts the tray program under Xvfb with the stand-ins from stubs/: the DAD (and its self-tester)
# on pseudo-terminals, the logging and firmware service behind http_proxy, and trayer as the
# system tray. The program runs in its build folder, where its quavarix.ini points the DAD's port
# at the stand-in. DISPLAY_SIZE sets Xvfb's screen. Ends when the program ends.
set -e
ROOT=$(cd "$(dirname "$0")/.." && pwd)
bash "$ROOT/stubs/build-native.sh"
dotnet build "$ROOT/DADTrayApp/DADTrayApp.vbproj" -nologo -v q
bash "$ROOT/stubs/device-start.sh"
sh "$ROOT/stubs/service-start.sh"
trap 'bash "$ROOT/stubs/device-stop.sh"; sh "$ROOT/stubs/service-stop.sh"' EXIT
cd "$ROOT/DADTrayApp/bin/Debug/net48"
printf '[InterfaceModule]\nPort=%s\n' "${DAD_PORT:-/dev/ttyUSB-DAD}" > quavarix.ini
export MONO_IOMAP=all http_proxy=http://127.0.0.1:${DAD_SERVICE_PORT:-8088}
xvfb-run -a -s "-screen 0 ${DISPLAY_SIZE:-1024x768x24}" sh -c "trayer --edge top --align right --widthtype request --height 24 & LD_PRELOAD=$ROOT/stubs/ptyshim/libptyshim.so mono DADTrayApp.exe"
