#!/bin/sh
# Starts the clamp meter's stand-in on a pseudo-terminal linked as COM0 in the current folder,
# where the program is then started. Arguments: DC and AC amperes (defaults 2 and 5).
exe="$(cd "$(dirname "$0")" && pwd)/ClampMeter/bin/Debug/net48/ClampMeter.exe"
exec socat pty,rawer,link=COM0 EXEC:"mono $exe ${1:-2} ${2:-5}"
