#!/bin/sh
# Builds the solution, lays out the stand-in simulators (stubs/simulator) under $AFLT_SIM
# (default $HOME/AFLT-sim), starts the update server stand-in (stubs/updateserver) on
# 127.0.0.1 serving $AFLT_SIM/update-server (made with the running release if missing) and
# starts the main program, its requests sent there through http_proxy, under Xvfb when there
# is no display. Printing goes to CUPS's PDF printer (Debian's cups-pdf), set up here.
set -e
cd "$(dirname "$0")/.."
dotnet build AFLT.slnx -v q -nologo
# The printer (scripts/printer.sh). A file the program opens by name goes through xdg-open,
# which shows text in xmore (x11-apps).
sh scripts/printer.sh
if ! command -v xdg-open >/dev/null || ! command -v xmore >/dev/null; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y xdg-utils x11-apps file
fi
mkdir -p "$HOME/.local/share/applications"
printf '[Desktop Entry]\nType=Application\nName=xmore\nExec=xmore %%f\nMimeType=text/plain;\n' > "$HOME/.local/share/applications/xmore.desktop"
xdg-mime default xmore.desktop text/plain
SIM="${AFLT_SIM:-$HOME/AFLT-sim}"
BIN="$PWD/002_AFLT3/src/bin/Debug"
sh stubs/simulator/setup.sh "$SIM" "$BIN/FS9 Compilers"
UPD="$SIM/update-server/Applications/AFLT"
if [ ! -f "$UPD/Control.txt" ]; then
    mkdir -p "$UPD/Downloads"
    printf 'Archive=Downloads/AFLT_3102(f).zip\r\n' > "$UPD/Control.txt"
fi
PORT="${AFLT_UPDATE_PORT:-8931}"
mono stubs/updateserver/bin/Debug/UpdateServer.exe "$SIM/update-server" "$PORT" > "$SIM/update-server.log" 2>&1 &
SERVER=$!
trap 'kill $SERVER' EXIT
export http_proxy="http://127.0.0.1:$PORT" MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then RUN="xvfb-run -a"; else RUN=""; fi
cd "$BIN"
$RUN mono AFLT3.exe
