#!/bin/bash
# Build and test: installs what a fresh Debian machine lacks (Mono, Xvfb, xdotool, trayer; as root), builds
# the program and the stand-ins, and runs the tests under Mono in a virtual X display.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v xdotool >/dev/null || ! command -v trayer >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth xdotool trayer
fi
dotnet build stubs/SqlServer
dotnet build stubs/cmd
export MONO_IOMAP=all PATH="$PWD/stubs:$PATH"
xvfb-run -a -s "-screen 0 1024x768x24" dotnet test tests/WindowsApplication1.Tests "$@"
