#!/usr/bin/env bash
# Starts the program as a user runs it, with the board stand-in in place of the display board:
# socat makes a pseudo-terminal pair (the program's end linked as /dev/ttyUSB0), the board
# stand-in opens the other end, and the program runs through the host (pty shim preloaded,
# MONO_PATH set) on the current DISPLAY. When the program exits, what this started is stopped.
# The board's temperature in degrees C is BOARD_TEMPERATURE, 25 unless set.
set -u
stubs=$(cd "$(dirname "$0")" && pwd)
top=$(dirname "$stubs")
app=$top/src/bin/Debug/net48
board_tty=/tmp/board-tty-$$
for project in "$top/src" "$stubs/Host" "$stubs/Board"; do
  dotnet build -nologo -v q "$project" > /dev/null || { echo "build of $project failed" >&2; exit 1; }
done
mkdir -p "$stubs/bin" && gcc -shared -fPIC -O2 -o "$stubs/bin/ptyshim.so" "$stubs/ptyshim.c" -ldl || exit 1

[ -L /dev/ttyUSB0 ] && rm -f /dev/ttyUSB0   # a link left by a socat that was killed
socat pty,link=/dev/ttyUSB0,rawer pty,link="$board_tty",rawer &
socat_pid=$!
for _ in $(seq 50); do [ -e "$board_tty" ] && [ -e /dev/ttyUSB0 ] && break; sleep 0.1; done
mono "$stubs/Board/bin/Debug/net48/Board.exe" "$board_tty" "${BOARD_TEMPERATURE:-25}" &
board_pid=$!

# The host runs from the program's folder, so that Application.StartupPath, where the program
# keeps its defaults files, is the program's.
cp "$stubs/Host/bin/Debug/net48/Host.exe" "$app/"
cd "$app" && LD_PRELOAD="$stubs/bin/ptyshim.so" MONO_PATH="$app" MONO_IOMAP=all mono "$app/Host.exe" "$app/NEW2KRGBSW.exe"
status=$?
kill "$board_pid" "$socat_pid" 2> /dev/null
wait "$board_pid" "$socat_pid" 2> /dev/null
exit $status
