#!/usr/bin/env bash
# Builds (when needed) and starts Netzlaufwerk through the Windows host stand-in (stubs/WindowsHost).
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
host="$here/stubs/WindowsHost/bin/Debug/net48/WindowsHost.exe"
if [ ! -f "$host" ] || [ -n "$(find "$here/src" "$here/stubs" -newer "$host" -name '*.vb*' -print -quit)" ]; then
  dotnet build "$here/stubs/WindowsHost/WindowsHost.vbproj" -nologo -v q >&2
fi
export MONO_IOMAP=all
exec mono "$host" "$@"
