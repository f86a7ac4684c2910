#!/usr/bin/env bash
# Stand-in for the serial line and the card terminal: links two pseudo-terminals with socat,
# /tmp/tefii-pos for the program and /tmp/tefii-terminal for the terminal, and plays the given
# script on the terminal's end (TerminalStandIn/Terminal.vb). Also builds ptymodem.so, which the
# program must preload to open its end (see ptymodem.c).
# Usage: bash stubs/terminal.sh <script>
set -eu
here=$(cd "$(dirname "$0")" && pwd)
gcc -shared -fPIC -o "$here/ptymodem.so" "$here/ptymodem.c" -ldl
dotnet build -nologo -v q "$here/TerminalStandIn" >/dev/null
socat pty,raw,echo=0,link=/tmp/tefii-pos pty,raw,echo=0,link=/tmp/tefii-terminal &
line=$!
trap 'kill $line' EXIT
while [ ! -e /tmp/tefii-pos ] || [ ! -e /tmp/tefii-terminal ]; do sleep 0.1; done
LD_PRELOAD="$here/ptymodem.so" mono "$here/TerminalStandIn/bin/Debug/net48/TerminalStandIn.exe" /tmp/tefii-terminal "$1"
