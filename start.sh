#!/usr/bin/env bash
# Builds (when needed) and starts Netzlaufwerk through the Windows host stand-in (stubs/WindowsHost).
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
host="$here/stubs/WindowsHost/bin/Debug/net48/WindowsHost.exe"
if [ ! -f "$host" ] || [ -n "$(find "$here/src" "$here/stubs" -newer "$host" -type f -not -path '*/bin/*' -not -path '*/obj/*' -print -quit)" ]; then
  dotnet build "$here/stubs/WindowsHost/WindowsHost.vbproj" -nologo -v q >&2
fi
export MONO_IOMAP=all
# notepad.exe and HH.EXE: the viewer stand-ins (stubs/Viewer)
export PATH="$here/stubs/bin:$PATH"
exec mono "$host" "$@"
