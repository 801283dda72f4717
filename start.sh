#!/usr/bin/env bash
# Starts the reader under Mono with the stand-ins of stubs/ (see README): bash start.sh [file]
here="$(cd "$(dirname "$0")" && pwd)"
. "$here/stubs/env.sh"
exe="$here/src/bin/Debug/net48/InvoiceReader.exe"
[ -f "$exe" ] || dotnet build "$here/src/InvReader.vbproj" -nologo -v q >/dev/null || exit 1
if [ -n "${DISPLAY:-}" ]; then exec mono "$exe" "$@"; fi
exec xvfb-run -a -s "-screen 0 1280x1024x24" sh "$here/stubs/desktop.sh" mono "$exe" "$@"
