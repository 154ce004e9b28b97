#!/usr/bin/env bash
# Builds and runs all the tests: the pty shim, then the xunit project through Mono, on a
# virtual display with a window manager (the close test closes a window as a user does).
set -u
top=$(cd "$(dirname "$0")/.." && pwd)
mkdir -p "$top/stubs/bin" && gcc -shared -fPIC -O2 -o "$top/stubs/bin/ptyshim.so" "$top/stubs/ptyshim.c" -ldl || exit 1
export LD_PRELOAD=$top/stubs/bin/ptyshim.so MONO_IOMAP=all
exec timeout 45m xvfb-run -a -s "-screen 0 1280x1024x24" bash -c '
  openbox > /dev/null 2>&1 &
  dotnet test "$0/tests/NEW2KRGBSW.Tests.vbproj" --blame-hang-timeout 10m --logger "console;verbosity=normal" "$@"' "$top" "$@"
