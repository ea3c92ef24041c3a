#!/bin/bash
# Stand-in for a serial NMEA 0183 GPS receiver, since this machine has none. It plays the lines
# of the NMEA file that it is given, each ended with CR LF, about two a second, again and again,
# on a pseudo-terminal linked at /dev/ttyUSB<N> (N is 0 unless given), where the control's port
# scan finds it. It sends nothing but that file. It first builds ptymodem.so beside it when
# missing: the program that opens the port needs that library in LD_PRELOAD (see ptymodem.c).
# Usage: stubs/gps-receiver.sh [FILE [N]]; with no FILE it only builds ptymodem.so.
set -e
here=$(cd "$(dirname "$0")" && pwd)
[ -f "$here/ptymodem.so" ] || gcc -shared -fPIC -o "$here/ptymodem.so" "$here/ptymodem.c" -ldl
[ -n "$1" ] || exit 0
if [ "$1" = --play ]; then
    while :; do
        while IFS= read -r line || [ -n "$line" ]; do
            printf '%s\r\n' "${line%$'\r'}"
            sleep 0.5
        done < "$2"
    done
fi
link=/dev/ttyUSB${2:-0}
rm -f "$link"
exec socat PTY,link="$link",raw,echo=0 EXEC:"$here/gps-receiver.sh --play $(realpath "$1")"
