#!/bin/sh
# Builds every project of the solution and runs all tests under Mono and Xvfb, with the
# printer of scripts/printer.sh.
set -e
cd "$(dirname "$0")/.."
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel libmono-system-windows-forms4.0-cil xvfb xauth
fi
sh scripts/printer.sh
export MONO_IOMAP=all
xvfb-run -a dotnet test AFLT.slnx
