#!/bin/sh
# Stops what device-start.sh started, by the PIDs it wrote, and removes the port links and the
# ports' WMI registrations.
DAD_DIR=${DAD_DIR:-/tmp/dad-standin}
DAD_PORT=${DAD_PORT:-/dev/ttyUSB-DAD}
DAD_SELFTEST_PORT=${DAD_SELFTEST_PORT:-/dev/ttyUSB-DADST}
DAD_WMI_DIR=${DAD_WMI_DIR:-$DAD_DIR/wmi}
for name in device socat selftest-socat; do
    if [ -f "$DAD_DIR/$name.pid" ]; then
        kill "$(cat "$DAD_DIR/$name.pid")" 2>/dev/null
        rm -f "$DAD_DIR/$name.pid"
    fi
done
rm -f "$DAD_PORT" "$DAD_WMI_DIR/$(basename "$DAD_PORT").port"
rm -f "$DAD_SELFTEST_PORT" "$DAD_WMI_DIR/$(basename "$DAD_SELFTEST_PORT").port"
