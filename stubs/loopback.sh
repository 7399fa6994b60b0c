#!/bin/bash
# Stand-in for the device on the serial port: a loopback plug that sends back every byte written.
# Usage: stubs/loopback.sh LINK... -- COMMAND [ARGS...]
# Each LINK (e.g. tests/bin/Debug/net48/COM7) becomes a socat pseudo-terminal looped back through
# cat. COMMAND runs under xvfb-run with ptyport.c preloaded; its exit code is passed on.
set -e
here=$(cd "$(dirname "$0")" && pwd)
links=()
while [ "$1" != "--" ]; do links+=("$1"); shift; done
shift
tmp=$(mktemp -d)
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait 2>/dev/null; rm -rf "$tmp" "${links[@]}"' EXIT
gcc -shared -fPIC -o "$tmp/ptyport.so" "$here/ptyport.c" -ldl
for link in "${links[@]}"; do
  mkdir -p "$(dirname "$link")"
  socat pty,link="$link",rawer exec:cat & pids+=($!)
  while [ ! -e "$link" ]; do sleep 0.1; done
done
set +e
LD_PRELOAD="$tmp/ptyport.so" xvfb-run -a "$@"
