#!/usr/bin/env bash
# Starts the program with its stand-ins: the CUPS PDF printer, the Panther device on COM3 in the
# program's folder (with the serial-port shim) and NotePad on PATH. Windows show on $DISPLAY, or
# under Xvfb where there is none. Needs what .ci/run installs (mono-complete, xvfb, socat, gcc).
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
bash "$root/stubs/start-printer.sh"
dotnet build "$root/RealTimeDeadweightSystem.sln" -c Release -nologo -v q
cd "$root/RealTimeDeadweightSystem/src/bin/Release/net48"
shim=$(bash "$root/stubs/start-device.sh" . COM3)
trap 'kill "$(cat .COM3.pid)" 2>/dev/null || true' EXIT
xvfb=(); [ -n "${DISPLAY:-}" ] || xvfb=(xvfb-run -a)
PATH="$root/stubs/NotePad/bin/Release/net48:$PATH" MONO_IOMAP=all LD_PRELOAD="$shim" \
  "${xvfb[@]}" mono RealTimeDeadweightSystem.exe
