#!/usr/bin/env bash
# Stand-in for a printer: a printer is a device and is not rebuilt. This starts CUPS and makes a
# CUPS-PDF printer (Debian's printer-driver-cups-pdf) the default, so each print job is written
# as a PDF to the printing user's ~/PDF folder.
set -eu
pgrep -x cupsd >/dev/null || cupsd
for i in $(seq 50); do lpstat -r >/dev/null 2>&1 && break; sleep 0.1; done
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF
