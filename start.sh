#!/usr/bin/env bash
# Starts the program under Xvfb, with cupsd running and a PDF printer as default for print preview.
set -eu
cd "$(dirname "$0")"
bash .ci/printer
[ -f src/bin/Debug/net48/PFD.exe ] || dotnet build PFD.slnx
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24" mono src/bin/Debug/net48/PFD.exe
