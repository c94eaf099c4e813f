#!/usr/bin/env bash
# Stand-in for a printer: CUPS with cups-pdf, whose default queue "PDF" prints to a PDF file under ~/PDF.
# Installs both when they are missing, starts cupsd and makes the queue the default. Run it (as root)
# before printing or running the tests; cupsd must be running whenever the program prints.
set -e
if ! command -v cupsd >/dev/null || [ ! -e /usr/lib/cups/backend/cups-pdf ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq cups printer-driver-cups-pdf
fi
lpstat -r 2>/dev/null | grep -q "is running" || /usr/sbin/cupsd
lpadmin -p PDF -E -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF
