#!/usr/bin/env bash
# Builds everything and runs every test: xunit's console runner under Mono, on a virtual display
# (Xvfb), with the CUPS-PDF printer stand-in started for the print tests.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build cwPreviewCtl.slnx -nologo -v q
bash stubs/cups-pdf-printer.sh
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
status=0
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/bin/Debug/net48/PreviewTests.dll -parallel none -noshadow | tee /tmp/xunit.log || status=$?
grep -o "Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*" /tmp/xunit.log |
    awk -F'[:,] *' '{ printf "tests: %d passed, %d failed, %d skipped\n", $2 - $6 - $8 - $4, $6 + $4, $8 }'
exit $status
