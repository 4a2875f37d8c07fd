#!/bin/sh
# Builds the stand-ins for the Windows DLLs into stubs/bin, each under the names the code calls it by.
set -e
cd "$(dirname "$0")"
mkdir -p bin
cc="${CC:-cc} -shared -fPIC -O2 -Wall -Wno-format-truncation"
$cc -o bin/KERNEL32 kernel32.c
$cc -o bin/User32 user32.c -lX11
$cc -o bin/SHELL32 shell32.c kernel32.c
$cc -o bin/winmm.dll winmm.c
$cc -o bin/PowrProf.dll powrprof.c
$cc -o bin/advapi32.dll advapi32.c
$cc -o bin/UNLHA32.DLL unlha32.c
$cc -o bin/pieceif.dll pieceif.c
cp bin/KERNEL32 bin/kernel32
cp bin/User32 bin/user32
cp bin/User32 bin/user32.dll
cp bin/SHELL32 bin/shell32.dll
