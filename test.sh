#!/usr/bin/env bash
# Builds the add-in, its stand-ins and the tests, then runs the tests under Mono in a virtual
# display, with German culture and a home folder of their own (settings and trial are per user).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/AufmassAddIn.Tests.vbproj -c Release -nologo -v q
runner="$(find ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472 -name xunit.console.exe)"
cd tests/bin/Release/net48
set +e
log="$(mktemp)"
# Mono may hang while shutting down the forms after the runner has finished: the run is ended
# after a time limit, and the runner's summary decides.
HOME="$(mktemp -d)" MONO_IOMAP=all LANG=de_DE.UTF-8 xvfb-run -a timeout 2400 mono "$runner" AufmassAddIn.Tests.dll -noshadow "$@" | tee "$log"
code=${PIPESTATUS[0]}
if grep -q "Errors: 0, Failed: 0" "$log"; then code=0; elif [ "$code" = 0 ]; then code=1; fi
# The runner's summary as the plain closing line "N passed, N failed".
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log" |
  awk '{ print $1 - $2 - $3 - $4 " passed, " $2 + $3 " failed" }'
exit $code
