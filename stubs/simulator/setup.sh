#!/bin/sh
# Stand-in for installed flight simulators (FS9, FSX, Prepar3D v4) and their SDKs: not a
# simulator, only the install layout the main program looks for. It makes a folder per
# simulator with a placeholder exe and the folders the jobs write into, an SDK folder per
# simulator for the BGL compiler stand-in, and registers them in Mono's file registry (HKCU).
# Usage: setup.sh <root folder> [<folder holding the bglcomp.exe stand-in>]
set -e
ROOT="$1"
TOOLS="$2"
REG="$HOME/.mono/registry/CurrentUser/software"

register() { # <key path in lower case> <value name> <folder>
    mkdir -p "$REG/$1"
    printf '<values><value name="%s" type="string">%s</value></values>\n' "$2" "$3" > "$REG/$1/values.xml"
}

sim() { # <folder> <exe> <key path> <value name>
    mkdir -p "$ROOT/$1/Addon Scenery" "$ROOT/$1/Effects"
    echo "placeholder for the simulator's program" > "$ROOT/$1/$2"
    register "$3" "$4" "$ROOT/$1"
}

sdk() { # <folder> <compiler folder under it> <key path>
    mkdir -p "$ROOT/$1/$2"
    if [ -f "$TOOLS/bglcomp.exe" ]; then cp "$TOOLS/bglcomp.exe" "$ROOT/$1/$2/"; fi
    register "$3" SetupPath "$ROOT/$1"
}

sim FS9 FS9.exe "microsoft/microsoft games/flight simulator/9.0" "EXE Path"
sim FSX FSX.exe "microsoft/microsoft games/flight simulator/10.0" SetupPath
sim P3Dv4 Prepar3D.exe "lockheed martin/prepar3d v4" SetupPath
sdk "FSX SDK" "SDK/Environment Kit/BGL Compiler SDK" "microsoft/microsoft games/flight simulator x sdk"
sdk "P3Dv4 SDK" "World/Scenery" "lockheed martin/prepar3d v4 sdk"
