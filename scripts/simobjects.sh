#!/bin/sh
# Starts the SimObjects program "AFLT (SimObjects).exe" in an add-on folder made by Make Library
# for Prepar3D (default "$HOME/Prepar3d v4 Add-ons/AFLT for P3D"; its XML folder holds the
# placement files), against the SimConnect stand-in (stubs/simconnect) in $AFLT_SIM (default
# $HOME/AFLT-sim). The stand-in simulator runs while $AFLT_SIM/simconnect-state.txt exists:
# made here with an eyepoint 1 nm south of the first airport if missing, removed with --stopped.
# Edit the file while the program runs to move the eyepoint; read $AFLT_SIM/simconnect.log.
set -e
cd "$(dirname "$0")/.."
if [ "$1" = "--stopped" ]; then STOPPED=1; shift; fi
DIR="${1:-$HOME/Prepar3d v4 Add-ons/AFLT for P3D}"
export AFLT_SIM="${AFLT_SIM:-$HOME/AFLT-sim}" MONO_IOMAP=all
mkdir -p "$AFLT_SIM"
if [ -n "$STOPPED" ]; then
    rm -f "$AFLT_SIM/simconnect-state.txt"
elif [ ! -f "$AFLT_SIM/simconnect-state.txt" ]; then
    LATLON=$(cat "$DIR"/XML/*.xml | tr -s ' \r\n' ' ' | sed -n 's/.*<Airport[^>]* lat="\([^"]*\)"[^>]* lon="\([^"]*\)".*/\1 \2/p' | head -1)
    set -- $LATLON
    printf 'PLANE LATITUDE=%s\nPLANE LONGITUDE=%s\nPLANE ALTITUDE=1000\nTIME OF DAY=3\nAMBIENT VISIBILITY=10000\nLOCAL TIME=43200\n' \
        "$(awk "BEGIN{print ${1:-0} - 1/60}")" "${2:-0}" > "$AFLT_SIM/simconnect-state.txt"
fi
if [ -z "$DISPLAY" ]; then RUN="xvfb-run -a"; else RUN=""; fi
cd "$DIR"
$RUN mono "AFLT (SimObjects).exe"
