#!/bin/sh
# Stand-in for the total station at the other end of a serial cable. socat links a
# pseudo-terminal at PORT (default /dev/ttyUSB0, a name that SerialPort.GetPortNames lists) and
# waits until the program opens it (when receiving, the instrument's own end holds the line open,
# so that a program that writes and closes at once is not missed); then it plays the instrument:
#   instrument.sh send FILE     sends an STX line, FILE's lines and an ETX line, each ending CR LF
#   instrument.sh receive FILE  writes what the program sends, up to its ETX line, into FILE
set -e
port=${PORT:-/dev/ttyUSB0}
self=$(readlink -f "$0")
file=$(readlink -f "$2")
case "$1" in
send)
    exec socat PTY,link="$port",raw,echo=0,wait-slave,pty-interval=0.1 EXEC:"$self transmit $file" ;;
receive)
    socat -u PTY,link="$port",raw,echo=0,wait-slave,pty-interval=0.1 EXEC:"$self record $file" &
    while [ ! -e "$port" ]; do sleep 0.1; done
    exec 3<>"$port"
    wait $! ;;
transmit)
    printf '\002\r\n'
    sed 's/\r*$/\r/' "$file"
    printf '\003\r\n'
    sleep 1 ;;
record)
    etx=$(printf '\003')
    while IFS= read -r line; do
        printf '%s\n' "$line"
        case "$line" in "$etx"*) break ;; esac
    done > "$file" ;;
*)
    echo "usage: $0 send|receive FILE" >&2
    exit 2 ;;
esac
