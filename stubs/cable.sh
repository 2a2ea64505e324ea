#!/usr/bin/env bash
# Stand-in for the serial cable and the fiscal printer on its far end. A socat pair of
# pseudo-terminals links PORT (e.g. ./COM3, which the programs open) to PORT.device, where the device
# stand-in (bin/Device.exe) answers and prints to TAPE.
#   stubs/cable.sh start PORT bravo|ecr TAPE [CONDITION]
#   stubs/cable.sh stop PORT
set -eu
stubs=$(cd "$(dirname "$0")" && pwd)
port=$2
case $1 in
start)
    socat "PTY,link=$port,raw,echo=0" "PTY,link=$port.device,raw,echo=0" >/dev/null 2>&1 &
    echo $! > "$port.pids"
    for _ in $(seq 100); do [ -e "$port" ] && [ -e "$port.device" ] && break; sleep 0.05; done
    mono "$stubs/bin/Device.exe" "$port.device" "$3" "$4" "${5:-}" >>"$port.device.log" 2>&1 &
    echo $! >> "$port.pids"
    ;;
stop)
    kill $(cat "$port.pids") 2>/dev/null || true
    rm -f "$port.pids" "$port.device.log"
    ;;
esac
