#!/bin/sh
# Stand-in for a printer (a device): installs standin-backend into CUPS, starts cupsd and adds
# the raw queue StandIn, whose jobs land in $STANDIN_PRINTER_DIR (default /tmp/standin-printer).
# Run as root; running it again does no harm.
set -e
folder=${STANDIN_PRINTER_DIR:-/tmp/standin-printer}
mkdir -p "$folder"
install -m 0700 "$(dirname "$0")/standin-backend" /usr/lib/cups/backend/standin
lpstat -r | grep -q 'is running' || cupsd
until lpstat -r | grep -q 'is running'; do sleep 0.2; done
lpadmin -p StandIn -E -v "standin:$folder" -m raw 2>/dev/null
