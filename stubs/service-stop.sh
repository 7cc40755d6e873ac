#!/bin/sh
# Stops what service-start.sh started, by the PID it wrote.
DAD_SERVICE_DIR=${DAD_SERVICE_DIR:-/tmp/dad-service}
if [ -f "$DAD_SERVICE_DIR/service.pid" ]; then
    kill "$(cat "$DAD_SERVICE_DIR/service.pid")" 2>/dev/null
    rm -f "$DAD_SERVICE_DIR/service.pid"
fi
