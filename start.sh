#!/bin/bash
# Builds the program and the stand-in servers, starts the servers on 127.0.0.1 in the background
# (arguments go to them: a port, or "offline" for the printer), runs the program, and stops the
# servers when its window closes. Without a display the program runs under Xvfb.
set -e
cd "$(dirname "$0")"
dotnet build stubs/Servers/Servers.vbproj
dotnet build src/ServTest.vbproj
mono stubs/Servers/bin/Debug/net48/Servers.exe "$@" &
trap "kill $!" EXIT
cd src/bin/Debug/net48
if [ -n "$DISPLAY" ]; then
    MONO_IOMAP=all mono ServTest.exe
else
    MONO_IOMAP=all xvfb-run -a mono ServTest.exe
fi
