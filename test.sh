#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, and runs the tests on a virtual X display with
# a window manager (dialogs get the keyboard from it). Needs mono-devel, xvfb, xauth, openbox,
# socat and gcc.
set -e
cd "$(dirname "$0")"
gcc -shared -fPIC -o stubs/ptyfix.so stubs/ptyfix.c -ldl
export LD_PRELOAD=$PWD/stubs/ptyfix.so MONO_IOMAP=all
xvfb-run -a -s "-screen 0 1024x768x24" sh -c 'openbox & dotnet test tests --logger "console;verbosity=normal"'
