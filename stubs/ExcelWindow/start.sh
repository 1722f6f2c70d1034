#!/usr/bin/env bash
# Starts the program: builds the Excel window (the stand-in for Excel, with the add-in beside it)
# and runs it under Mono with German culture; in a virtual display when there is none.
# Arguments are passed on, e.g. /excel11 to start as Excel 2003 with menus and toolbars.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build ExcelWindow.vbproj -nologo -v q
cd bin/Debug/net48
export MONO_IOMAP=all LANG=de_DE.UTF-8
if [ -z "${DISPLAY:-}" ]; then
  exec xvfb-run -a mono ExcelWindow.exe "$@"
fi
exec mono ExcelWindow.exe "$@"
