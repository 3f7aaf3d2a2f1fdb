#!/bin/bash
# Stand-in for the ticket printer: CUPS with a cups-pdf queue named PDF, whose output is a PDF
# file. Mono's System.Drawing.Printing prints to it through libcups like to a real printer.
# Run as root on Debian; safe to run again. Prints the folder where the PDF files appear.
set -e

if ! dpkg -s cups printer-driver-cups-pdf libcups2 libgdiplus poppler-utils >/dev/null 2>&1; then
    apt-get update
    # libcups2: Mono loads it as libcups (dllmap to libcups.so.2); libgdiplus draws the pages;
    # printer-driver-cups-pdf is cups-pdf; poppler-utils gives pdftotext to read what was printed.
    DEBIAN_FRONTEND=noninteractive apt-get install -y cups printer-driver-cups-pdf libcups2 libgdiplus poppler-utils
fi

# Start the scheduler without systemd.
if ! LC_ALL=C lpstat -r 2>/dev/null | grep -q "is running"; then
    cupsd
    for i in $(seq 1 20); do
        LC_ALL=C lpstat -r 2>/dev/null | grep -q "is running" && break
        sleep 0.5
    done
fi

if ! lpstat -v PDF >/dev/null 2>&1; then
    lpadmin -p PDF -v cups-pdf:/ -E -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd
fi

# cups-pdf writes to ${HOME}/PDF of the user who prints (cups-pdf.conf "Out").
out="$(getent passwd "${SUDO_USER:-$(id -un)}" | cut -d: -f6)/PDF"
mkdir -p "$out"
echo "$out"
