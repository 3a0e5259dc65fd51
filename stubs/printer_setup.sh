#!/usr/bin/env bash
# Sets up the stand-in printer: installs the cardfile backend into CUPS, starts cupsd and adds the
# queue CardPrinter, whose jobs land as PostScript files in FOLDER.
# usage: stubs/printer_setup.sh FOLDER     (ghostscript turns a job into a PNG to look at:
#        gs -q -sDEVICE=png16m -r100 -o card.png FOLDER/job-1.ps)
set -euo pipefail
folder=$(realpath -m "${1:-/tmp/cards}")
mkdir -p "$folder"
install -m 0700 "$(dirname "$0")/cups-cardfile" /usr/lib/cups/backend/cardfile
pgrep -x cupsd >/dev/null || cupsd
for i in $(seq 20); do lpstat -r >/dev/null 2>&1 && break; sleep 0.5; done
lpadmin -p CardPrinter -E -v "cardfile:$folder" -m raw 2>/dev/null || lpadmin -p CardPrinter -E -v "cardfile:$folder"
cupsenable CardPrinter
cupsaccept CardPrinter
