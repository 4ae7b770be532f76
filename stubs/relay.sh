#!/usr/bin/env bash
# Stand-in for the USB relay, a device: a pseudo-terminal under /dev/ttyUSB9 (the seed's
# SystemInfo.Relay_Port), made by socat, which writes every byte the program sends to it (the relay
# commands FF 01 01, on, and FF 01 00, off) to a log file. The program runs with relayshim.so
# preloaded so that Mono's SerialPort can open it.
#   relay.sh start [LOG]   (LOG defaults to /tmp/relay.log)
#   relay.sh stop
set -eu
PORT=/dev/ttyUSB9
PIDFILE=/tmp/relay-standin.pid
case "${1:-}" in
start)
    LOG=${2:-/tmp/relay.log}
    touch "$LOG"
    setsid socat -u PTY,link=$PORT,raw,echo=0 "OPEN:$LOG,append" >/dev/null 2>&1 < /dev/null &
    echo $! > "$PIDFILE"
    for _ in $(seq 100); do [ -e $PORT ] && break; sleep 0.05; done
    [ -e $PORT ] || { echo "relay stand-in did not start" >&2; exit 1; }
    # socat ends when the last holder of the port closes it; this one keeps it open.
    setsid sleep infinity < $PORT > /dev/null 2>&1 &
    echo $! >> "$PIDFILE" ;;
stop)
    [ -f "$PIDFILE" ] && kill $(cat "$PIDFILE") 2>/dev/null || true
    rm -f "$PIDFILE"
    for _ in $(seq 100); do [ -e $PORT ] || exit 0; sleep 0.05; done
    rm -f $PORT ;;
*)
    echo "usage: relay.sh start [LOG] | stop" >&2; exit 2 ;;
esac
