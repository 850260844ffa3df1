#!/usr/bin/env bash
# Starts SYNEVEL against the stand-ins in stubs/ (see README.md); under Xvfb when there is no display.
set -e
root=$(cd "$(dirname "$0")" && pwd)
export SYNEVEL_PROGRAMS="${SYNEVEL_PROGRAMS:-$root/src/bin/Debug/net48/programs}"
bash "$root/stubs/setup.sh"
# MONO_PATH: New window starts "...net48\synevel.exe", whose folder Mono takes for .../Debug.
export MONO_IOMAP=all PATH="$SYNEVEL_PROGRAMS:$PATH" SYNEVEL_CALLS="${SYNEVEL_CALLS:-$root/calls.log}" MONO_PATH="$root/src/bin/Debug/net48"
cd "$SYNEVEL_PROGRAMS"
if [ -n "$DISPLAY" ]; then
  exec mono "$root/src/bin/Debug/net48/synevel.exe"
fi
exec xvfb-run -a -s "-screen 0 1280x1024x24" mono "$root/src/bin/Debug/net48/synevel.exe"
