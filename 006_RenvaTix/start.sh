#!/usr/bin/env bash
# Starts the manager (auditManager.exe, clsMain.Main) under Mono, with SystemConfig.xml and BrandingConfig.xml
# beside the program; builds it if it is not built yet. The service must run first (../auditService/start.sh).
# The Windows folders the settings name (%AppData%, %ProgramData%, %UserProfile%) are taken from the environment,
# or else lie under ~/.local/share/auditSuite; the windows go to $DISPLAY, or without one to a virtual display.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
exe="$here/src/bin/Debug/net48/auditManager.exe"
[ -f "$exe" ] || dotnet build "$here/src/RenvaTix.csproj"
export MONO_IOMAP=all
export AppData="${AppData:-$HOME/.local/share/auditSuite/AppData}"
export ProgramData="${ProgramData:-$HOME/.local/share/auditSuite/ProgramData}"
export UserProfile="${UserProfile:-$HOME/.local/share/auditSuite/UserProfile}"
cd "$(dirname "$exe")"
if [ -n "${DISPLAY:-}" ]; then
  exec mono auditManager.exe "$@"
else
  exec xvfb-run -a -s "-screen 0 1600x1000x24 -noreset" mono auditManager.exe "$@"
fi
