#!/usr/bin/env bash
# Starts CUPS and makes a cups-pdf printer named PDF the default, so that print preview and
# print work without a printer device. PDFs land in cups-pdf's output folder (/root/PDF).
set -eu
service cups status >/dev/null 2>&1 || service cups start
for i in $(seq 1 40); do lpstat -r | grep -q "is running" && break; sleep 0.5; done
lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF
