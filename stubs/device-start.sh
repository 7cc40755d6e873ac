#!/bin/sh
# Starts the DAD stand-in (stubs/Device) on a serial pseudo-terminal pair made by socat, with the
# LD_PRELOAD pty shim (stubs/ptyshim) that lets Mono's SerialPort open a pty. The host's end of
# the pair is linked as DAD_PORT (default /dev/ttyUSB-DAD, a name SerialPort.GetPortNames lists)
# and registered for the WMI stand-in (stubs/Management) as "WEP Data Acquisition Device".
# The self-test module is served on a second pair, linked as DAD_SELFTEST_PORT (default
# /dev/ttyUSB-DADST) and registered as "WEP DAD Self-Test Module".
# The device answers from DAD_VEHICLE_FILE (default $DAD_DIR/vehicle.txt), a copy of
# stubs/Device/vehicle.txt made here; after a firmware download it knows the image's version from
# the firmware files in DAD_FIRMWARE_DIR (default stubs/Service). PIDs go to $DAD_DIR;
# device-stop.sh stops the three processes.
# Run the program and the tests with LD_PRELOAD=<this folder>/ptyshim/libptyshim.so.
set -e
STUBS=$(cd "$(dirname "$0")" && pwd)
DAD_DIR=${DAD_DIR:-/tmp/dad-standin}
DAD_PORT=${DAD_PORT:-/dev/ttyUSB-DAD}
DAD_SELFTEST_PORT=${DAD_SELFTEST_PORT:-/dev/ttyUSB-DADST}
DAD_FIRMWARE_DIR=${DAD_FIRMWARE_DIR:-$STUBS/Service}
export DAD_FIRMWARE_DIR
DAD_VEHICLE_FILE=${DAD_VEHICLE_FILE:-$DAD_DIR/vehicle.txt}
DAD_WMI_DIR=${DAD_WMI_DIR:-$DAD_DIR/wmi}
export DAD_WMI_DIR
mkdir -p "$DAD_DIR" "$DAD_WMI_DIR"

if [ ! -f "$STUBS/ptyshim/libptyshim.so" ] || [ "$STUBS/ptyshim/ptyshim.c" -nt "$STUBS/ptyshim/libptyshim.so" ]; then
    gcc -shared -fPIC -O2 -o "$STUBS/ptyshim/libptyshim.so" "$STUBS/ptyshim/ptyshim.c" -ldl
fi
dotnet build "$STUBS/Device/Device.vbproj" -nologo -v q >"$DAD_DIR/build.log" 2>&1 || { cat "$DAD_DIR/build.log"; exit 1; }
cp "$STUBS/Device/vehicle.txt" "$DAD_VEHICLE_FILE"

# pty_pair <name> <host port> <socat name>: the pair $DAD_DIR/<name>-host and -device, the host's
# end linked as the port; socat's PID in $DAD_DIR/<socat name>.pid.
pty_pair() {
    rm -f "$DAD_DIR/$1-host" "$DAD_DIR/$1-device"
    socat pty,raw,echo=0,link="$DAD_DIR/$1-host" pty,raw,echo=0,link="$DAD_DIR/$1-device" >"$DAD_DIR/$3.log" 2>&1 &
    echo $! >"$DAD_DIR/$3.pid"
    i=0
    while [ ! -e "$DAD_DIR/$1-host" ] || [ ! -e "$DAD_DIR/$1-device" ]; do
        i=$((i + 1)); [ $i -le 50 ] || { echo "socat did not make the pty pair" >&2; exit 1; }
        sleep 0.1
    done
    ln -sfn "$(readlink -f "$DAD_DIR/$1-host")" "$2"
}
pty_pair dad "$DAD_PORT" socat
pty_pair selftest "$DAD_SELFTEST_PORT" selftest-socat

LD_PRELOAD="$STUBS/ptyshim/libptyshim.so" nohup mono "$STUBS/Device/bin/Debug/net48/Device.exe" \
    "$DAD_DIR/dad-device" "$DAD_PORT" "$DAD_VEHICLE_FILE" "$DAD_DIR/selftest-device" "$DAD_SELFTEST_PORT" >"$DAD_DIR/device.log" 2>&1 &
echo $! >"$DAD_DIR/device.pid"
i=0
until grep -q "Data Acquisition Device stand-in on" "$DAD_DIR/device.log" 2>/dev/null &&
      grep -q "Self-Test Module stand-in on" "$DAD_DIR/device.log"; do
    i=$((i + 1)); [ $i -le 100 ] || { cat "$DAD_DIR/device.log" >&2; exit 1; }
    sleep 0.1
done
echo "DAD stand-in on $DAD_PORT, self-tester on $DAD_SELFTEST_PORT (device PID $(cat "$DAD_DIR/device.pid"), socat PIDs $(cat "$DAD_DIR/socat.pid") $(cat "$DAD_DIR/selftest-socat.pid"))"
