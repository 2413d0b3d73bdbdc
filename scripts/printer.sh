#!/bin/sh
# The printer: CUPS with its PDF printer (Debian's cups-pdf) as the default; prints land in
# $HOME/PDF. Used by the start and by the tests, whose print runs need an installed printer.
set -e
if ! command -v cupsd >/dev/null; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y cups printer-driver-cups-pdf
fi
# lpstat -r exits 0 either way; its answer tells. The scheduler takes a while on its first start.
LC_ALL=C lpstat -r | grep -q "is running" || cupsd
until LC_ALL=C lpstat -r | grep -q "is running"; do sleep 1; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpoptions -d PDF >/dev/null
