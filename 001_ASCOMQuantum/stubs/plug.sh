#!/usr/bin/env bash
# Plugs the Quantum filter wheel stand-in in on the first free /dev/ttyACM<n>, runs COMMAND in the
# driver's environment (Mono's registry in stubs/registry unless MONO_REGISTRY_PATH is set, the
# modem-line stand-in preloaded), then unplugs the wheel. Without wheel arguments it only runs COMMAND.
# Usage: plug.sh [PRODUCTID SERIAL VERSION NAME=OFFSET...] -- COMMAND...
set -u
here=$(cd "$(dirname "$0")" && pwd)
export MONO_REGISTRY_PATH=${MONO_REGISTRY_PATH:-$here/registry}
[ -e "$here/modemlines.so" ] || gcc -shared -fPIC -o "$here/modemlines.so" "$here/modemlines.c" -ldl || exit 1
export LD_PRELOAD=$here/modemlines.so
wheel=()
while [ "$1" != -- ]; do wheel+=("$1"); shift; done
shift
if [ ${#wheel[@]} -gt 0 ]; then
  n=0
  while [ -e /dev/ttyACM$n ]; do n=$((n + 1)); done
  port=/dev/ttyACM$n
  fifo=$(mktemp -u) && mkfifo "$fifo" || exit 1
  # Closing socat ends the wheel's input, and the wheel then leaves the USB enumeration.
  mono "$here/QuantumWheel/bin/Debug/net48/QuantumWheel.exe" "$port" "${wheel[@]}" <"$fifo" |
    socat pty,raw,echo=0,link=$port STDIO >"$fifo" &
  socat=$!
  trap 'kill $socat; wait; rm -f "$fifo"' EXIT
  key="$MONO_REGISTRY_PATH/LocalMachine/system/currentcontrolset/enum/usb/vid_04d8&pid_${wheel[0],,}/${wheel[1],,}"
  until [ -e "$port" ] && grep -qs "$port" "$key/device parameters/values.xml"; do sleep 0.1; done
  echo "Quantum Filter Wheel plugged in on $port" >&2
fi
"$@"
