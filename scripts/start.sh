#!/bin/sh
# Builds the solution, lays out the stand-in simulators (stubs/simulator) under $AFLT_SIM
# (default $HOME/AFLT-sim), starts the update server stand-in (stubs/updateserver) on
# 127.0.0.1 serving $AFLT_SIM/update-server (made with the running release if missing) and
# starts the main program, its requests sent there through http_proxy, under Xvfb when there
# is no display. Printing goes to CUPS's PDF printer (Debian's cups-pdf), set up here.
set -e
cd "$(dirname "$0")/.."
dotnet build AFLT.slnx -v q -nologo
# The printer: CUPS with its PDF printer as the default; prints land in $HOME/PDF. A file the
# program opens by name goes through xdg-open, which shows text in xmore (x11-apps).
if ! command -v cupsd >/dev/null || ! command -v xdg-open >/dev/null || ! command -v xmore >/dev/null; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y cups printer-driver-cups-pdf xdg-utils x11-apps file
fi
# lpstat -r exits 0 either way; its answer tells. The scheduler takes a while on its first start.
LC_ALL=C lpstat -r | grep -q "is running" || cupsd
until LC_ALL=C lpstat -r | grep -q "is running"; do sleep 1; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpoptions -d PDF >/dev/null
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
