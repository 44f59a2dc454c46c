#!/usr/bin/env bash
# Builds everything and runs every test: xunit's console runner under Mono, on a virtual display
# (Xvfb), with the CUPS-PDF printer stand-in started for the print tests. The print tests run in a
# process of their own: after a deep zoom Mono's text drawing fails for the rest of the process
# (Pango cannot make fonts that large), and the print dialogs draw text.
set -uo pipefail
cd "$(dirname "$0")"
dotnet build cwPreviewCtl.slnx -nologo -v q || exit 1
bash stubs/cups-pdf-printer.sh || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
log=$(mktemp)
status=0
for part in "-noclass PreviewTests.PrintTests" "-class PreviewTests.PrintTests"; do
    xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/bin/Debug/net48/PreviewTests.dll -parallel none -noshadow $part 2>&1 |
        grep -v "Pango-WARNING\|^$" | tee -a "$log"
    [ "${PIPESTATUS[0]}" = 0 ] || status=1
done
grep -o "Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*" "$log" |
    awk -F'[:,] *' '{ t += $2; e += $4; f += $6; s += $8 } END { printf "tests: %d passed, %d failed, %d skipped\n", t - e - f - s, e + f, s }'
rm -f "$log"
exit $status
