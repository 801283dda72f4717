#!/bin/sh
# Stand-in for the system's web browser (the opener behind Process.Start("https://…")).
# Mono looks an address up as a program on PATH, so env.sh links this script under each address
# the program names; it is started as <links>/https:/host/page. It reports the address it was
# started as: prints it and appends "browser <address>" to $STUBS_LOG.
case "$0" in
  */https:/*) url="${0#*/https:/}"; url="https://${url#/}" ;;
  */http:/*) url="${0#*/http:/}"; url="http://${url#/}" ;;
  *) url="$*" ;;
esac
echo "browser $url"
echo "browser $url" >> "${STUBS_LOG:-/tmp/invoice-reader-stubs.log}"
