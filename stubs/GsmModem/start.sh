#!/bin/sh
# Starts the GSM modem stand-in (stands in for a GSM modem on a serial port): socat makes a pseudo-terminal, links it
# under a serial port name that Mono's SerialPort.GetPortNames lists (/dev/ttyUSB*), and runs GsmModem.exe on its
# other end. Build first: dotnet build stubs/GsmModem/GsmModem.vbproj
# Usage: start.sh [port, default /dev/ttyUSB0] [log file, default gsmmodem.log in this folder]
#
# Two faults of Mono 6.8's serial port (Debian) stop the programs, so they run with MONO_CONFIG=<this folder>/bin/mono-serial.config,
# Mono's own config with two calls of its serial helper mapped to libc's abs (which returns its first argument, the
# file descriptor, so the call succeeds and does nothing):
# - set_signal: SerialPort.Open sets DTR/RTS with an ioctl that a pseudo-terminal refuses (ENOTTY) and Mono throws
#   (later Mono versions let it pass);
# - poll_serial: ReadExisting with nothing to read waits for data with no time limit (in .NET it returns ""), which
#   hangs a program that polls the port; ReadExisting only reads the bytes already there, so no wait is needed.
dir=$(cd "$(dirname "$0")" && pwd)
port=${1:-/dev/ttyUSB0}
log=${2:-$dir/gsmmodem.log}
sed '/<dllmap dll="MonoPosixHelper"/i\	<dllmap dll="MonoPosixHelper" os="!windows"><dllentry dll="libc.so.6" name="set_signal" target="abs"/><dllentry dll="libc.so.6" name="poll_serial" target="abs"/></dllmap>' \
    /etc/mono/config > "$dir/bin/mono-serial.config"
exec socat PTY,link="$port",raw,echo=0 EXEC:"mono $dir/bin/GsmModem.exe $log"
