#!/usr/bin/env bash
# Builds everything, starts the stand-ins of stubs/ on 127.0.0.1 and points the program at them.
set -euo pipefail
cd "$(dirname "$0")/.."
PORT=${STANDIN_PORT:-8790}
dotnet build SyraFen.slnx -v q -nologo
export MONO_IOMAP=all
export SYRAFEN_BOATRACE_URL=http://127.0.0.1:$PORT
export SYRAFEN_TELEBOAT_URL=http://127.0.0.1:$PORT/teleboat/
# Playwright's channel "msedge" looks for Edge here; Debian's Chromium stands in for it.
[ -e /opt/microsoft/msedge/msedge ] || { mkdir -p /opt/microsoft/msedge && ln -sf /usr/bin/chromium /opt/microsoft/msedge/msedge; }
mono stubs/StandIns/bin/Debug/net48/StandIns.exe "$PORT"
