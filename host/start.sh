#!/usr/bin/env bash
# Builds the module with its stand-ins and starts the host, which reads its actions from standard
# input. Saved files go under the folder it is started from. Dialogs show on $DISPLAY when there is
# one, else on a virtual display.
here="$(cd "$(dirname "$0")" && pwd)"
built="$(dotnet build "$here/Host.vbproj" -nologo -v q < /dev/null 2>&1)" || { echo "$built" >&2; exit 1; }
if [ -n "$DISPLAY" ]; then
    exec mono "$here/bin/Debug/net48/Host.exe"
fi
exec xvfb-run -a mono "$here/bin/Debug/net48/Host.exe"
