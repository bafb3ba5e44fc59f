#!/bin/sh
# Builds the Windows DLL stand-in into the folder given as $1 (default: this folder).
exec gcc -shared -fPIC -O2 -Wall -o "${1:-$(dirname "$0")}/libwin32stub.so" "$(dirname "$0")/win32stub.c"
