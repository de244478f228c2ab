#!/usr/bin/env bash
# Builds everything, starts the stand-ins of stubs/ on 127.0.0.1, points the program at them
# and starts the program (under Xvfb when there is no display).
set -euo pipefail
cd "$(dirname "$0")/.."
PORT=${STANDIN_PORT:-8790}
BASE=http://127.0.0.1:$PORT
dotnet build SyraFen.slnx -v q -nologo
# Playwright's channel "msedge" looks for Edge here; Debian's Chromium stands in for it.
[ -e /opt/microsoft/msedge/msedge ] || { mkdir -p /opt/microsoft/msedge && ln -sf /usr/bin/chromium /opt/microsoft/msedge/msedge; }
export MONO_IOMAP=all
export SYRAFEN_BOATRACE_URL=$BASE
export SYRAFEN_TELEBOAT_URL=$BASE/teleboat/
export SYRAFEN_LICENSE_URL=$BASE/license
export SYRAFEN_UPDATE_MANIFEST=$BASE/update/config.json
# The default browser and Windows Explorer: stand-ins that record what they are asked to open.
export PATH="$PWD/stubs/bin:$PATH"
mono stubs/StandIns/bin/Debug/net48/StandIns.exe "$PORT" &
STANDINS=$!
trap 'kill $STANDINS' EXIT
sleep 2
if [ -n "${DISPLAY:-}" ]; then
  mono 003_SyraFenApp/src/bin/Debug/net48/SyraFen.exe
else
  xvfb-run -a -s "-screen 0 1700x1000x24" mono 003_SyraFenApp/src/bin/Debug/net48/SyraFen.exe
fi
