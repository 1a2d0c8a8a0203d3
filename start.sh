#!/usr/bin/env bash
# Builds and starts the SPI DataFlash Programmer under Mono with its stand-ins from stubs/: the
# update server, the serial cable (two pseudo-terminals from socat, the program's end linked as
# $PORT, which socat removes again) and the programmer board, whose flash is kept in $FLASH. They
# stop when the program exits.
set -e
cd "$(dirname "$0")"
PORT=${PORT:-/dev/ttyUSB0}
FLASH=${FLASH:-$PWD/stubs/flash.bin}
for Project in src/DataFlashProgram.vbproj stubs/UpdateServer stubs/ProgrammerBoard; do
    dotnet build "$Project" -nologo -v q
done
gcc -shared -fPIC -o stubs/ptyfix.so stubs/ptyfix.c -ldl

Cable=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$Cable"' EXIT
mono stubs/UpdateServer/bin/Debug/net48/UpdateServer.exe 8077 "${UPDATE_XML:-stubs/updates.xml}" &
socat pty,link="$PORT",raw,echo=0 pty,link="$Cable/board",raw,echo=0 &
until [ -e "$PORT" ] && [ -e "$Cable/board" ]; do sleep 0.1; done
mono stubs/ProgrammerBoard/bin/Debug/net48/ProgrammerBoard.exe "$Cable/board" "$FLASH" &

http_proxy=http://127.0.0.1:8077 LD_PRELOAD=$PWD/stubs/ptyfix.so MONO_IOMAP=all mono src/bin/Debug/net48/DataFlashProgram.exe
