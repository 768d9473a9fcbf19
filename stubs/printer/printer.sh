# Stand-in for a real printer: Debian's cupsd started by hand with a PDF queue (printer-driver-cups-pdf)
# made the default, so that the print dialog and the preview have a valid printer. Nothing reaches paper:
# a printed job becomes a PDF file under the cups-pdf output folder.
# Source it: ". stubs/printer/printer.sh start", later ". stubs/printer/printer.sh stop".
case "$1" in
start)
  mkdir -p /run/cups
  cupsd -f >/dev/null 2>&1 &
  tordatra_cupsd=$!
  for _ in $(seq 40); do lpstat -r >/dev/null 2>&1 && break; sleep 0.25; done
  lpadmin -p TORDATRA_PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null
  lpadmin -d TORDATRA_PDF ;;
stop)
  [ -n "${tordatra_cupsd:-}" ] && kill "$tordatra_cupsd" && wait "$tordatra_cupsd" 2>/dev/null
  unset tordatra_cupsd ;;
esac
