#!/usr/bin/env bash
# Stands in for a Windows printer: the machines have none, so the report chart's print preview and
# printing (System.Drawing.Printing under Mono, through CUPS) would fail. This installs Debian's
# cups and printer-driver-cups-pdf if missing, starts cupsd if it is not running and adds a queue
# "PDF" (the default printer): a print lands as a PDF file in ~/PDF. Safe to run again.
set -euo pipefail
need=""
command -v cupsd >/dev/null 2>&1 || need="$need cups"
[ -f /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd ] || need="$need printer-driver-cups-pdf"
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  cupsd
  for _ in $(seq 1 50); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 0.1; done
fi
if ! lpstat -p PDF >/dev/null 2>&1; then
  lpadmin -p PDF -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd -E
fi
lpadmin -d PDF
