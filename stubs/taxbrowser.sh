#!/bin/sh
# Stand-in for the tax office browser bravaLix税局专用浏览器.exe, which the program starts from
# Form1's tax-assistant link. Copy it under that name into the folder of the TaxBrowser setting
# (or C:\bravaLix). It reports that it was started and from which folder: prints it and appends
# "taxbrowser <folder>" to $STUBS_LOG.
echo "taxbrowser $(cd "$(dirname "$0")" && pwd)"
echo "taxbrowser $(cd "$(dirname "$0")" && pwd)" >> "${STUBS_LOG:-/tmp/invoice-reader-stubs.log}"
