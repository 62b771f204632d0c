#!/bin/bash
# Starts the Prime controller stand-in (stubs/PrimeDevice, built by dotnet build) on a
# pseudo-terminal whose path is LINK, with the device memory read from STATEFILE:
#   bash stubs/device.sh LINK STATEFILE      e.g. bash stubs/device.sh /tmp/prime1 stubs/prime1.state
# Debian's Mono cannot open a pseudo-terminal as a SerialPort (it sets DTR/RTS, which a
# pseudo-terminal lacks), so the script first writes stubs/pty-mono.config, a copy of this
# machine's /etc/mono/config in which that call does nothing harmful; start Prime Setup (or the
# tests) with MONO_CONFIG set to it. With no arguments the script only writes that file.
set -e
here=$(cd "$(dirname "$0")" && pwd)
sed 's#^\([[:space:]]*\)\(<dllmap dll="MonoPosixHelper" target=.*\)$#\1<dllmap dll="MonoPosixHelper" os="!windows"><dllentry dll="libc.so.6" name="set_signal" target="isatty"/></dllmap>\n\1\2#' \
  /etc/mono/config > "$here/pty-mono.config"
[ $# -ge 2 ] || exit 0
exec socat PTY,link="$1",raw,echo=0 EXEC:"mono $here/PrimeDevice/bin/Debug/net48/PrimeDevice.exe $(realpath "$2")"
