#!/bin/sh
# Builds the radio stand-in (stubs/bluetooth) and puts it, with its dllmap, into each output folder given.
set -e
here=$(dirname "$0")
for out in "$@"; do
    gcc -shared -fPIC -fvisibility=hidden -O2 -Wall -o "$out/libbtstandin.so" "$here/btstandin.c"
    cp "$here/InTheHand.Net.Bluetooth.dll.config" "$out/"
done
