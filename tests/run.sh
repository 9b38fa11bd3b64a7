#!/usr/bin/env bash
# Lays the sample database anew, builds the program and its tests, and runs the tests under Xvfb
# with a window manager (LogIn's Enter key goes through SendKeys, which needs the active window).
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/start-db.sh
dotnet build tests/SEPA.Tests.vbproj -nologo -v q
cd tests/bin/Debug/net48
xvfb-run -a -s "-screen 0 1024x768x24" sh -c 'openbox & sleep 1; mono SEPA.Tests.exe'
