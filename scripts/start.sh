#!/bin/sh
# Builds the solution, lays out the stand-in simulators (stubs/simulator) under $AFLT_SIM
# (default $HOME/AFLT-sim) and starts the main program, under Xvfb when there is no display.
set -e
cd "$(dirname "$0")/.."
dotnet build AFLT.slnx -v q -nologo
BIN="$PWD/002_AFLT3/src/bin/Debug"
sh stubs/simulator/setup.sh "${AFLT_SIM:-$HOME/AFLT-sim}" "$BIN/FS9 Compilers"
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then RUN="xvfb-run -a"; else RUN=""; fi
cd "$BIN"
exec $RUN mono AFLT3.exe
