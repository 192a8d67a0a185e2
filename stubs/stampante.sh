#!/bin/sh
# Stand-in printer (no device behind it): starts Debian's cupsd when it is not running, lets
# queues write to files and makes the default queue "Stampante" with Stampante.ppd. Each job's
# PostScript is written to $STAMPANTE_FILE (default /tmp/stampante.ps), the last job replacing
# the one before.
set -e
file=${STAMPANTE_FILE:-/tmp/stampante.ps}
grep -q '^FileDevice Yes' /etc/cups/cups-files.conf || echo 'FileDevice Yes' >> /etc/cups/cups-files.conf
pgrep -x cupsd >/dev/null || cupsd
for n in $(seq 30); do lpstat -r 2>/dev/null | grep -q 'scheduler is running' && break; sleep 1; done
lpadmin -p Stampante -E -v "file://$file" -P "$(dirname "$0")/Stampante.ppd"
lpadmin -d Stampante
