#!/usr/bin/env bash
# README's test command: builds everything (restore and build without http_proxy, since NuGet's
# requests would otherwise go through the service stand-in), starts the stand-ins the tests need
# (the DAD with its self-tester, and the service), runs the tests under Mono with http_proxy set for
# that run only, and stops what it started by PID, also when a test fails. Exits with the tests'
# status. Run from the project's root.
set -eo pipefail
ROOT=$(cd "$(dirname "$0")/.." && pwd)
cd "$ROOT"
unset http_proxy HTTP_PROXY
export MONO_IOMAP=all

bash stubs/build-native.sh
dotnet build tests/QUAVARIX.Tests.vbproj -nologo -v q
trap 'bash stubs/device-stop.sh; sh stubs/service-stop.sh' EXIT
bash stubs/device-start.sh
sh stubs/service-start.sh

http_proxy=http://127.0.0.1:${DAD_SERVICE_PORT:-8088} LD_PRELOAD=$ROOT/stubs/ptyshim/libptyshim.so \
    xvfb-run -a dotnet test tests/QUAVARIX.Tests.vbproj --no-build
