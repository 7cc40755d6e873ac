#!/usr/bin/env bash
# Builds the native stand-ins in stubs/ (before `dotnet build`, which copies them beside the assemblies).
set -e
cd "$(dirname "$0")"
gcc -shared -fPIC -O2 -o kernel32ini/libkernel32ini.so kernel32ini/kernel32ini.c
gcc -shared -fPIC -O2 -o ptyshim/libptyshim.so ptyshim/ptyshim.c -ldl
