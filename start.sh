#!/bin/sh
# Builds the simulator if needed and starts it under Mono, through a copy of Mono's runtime named
# Sim, so that the process is named Sim and a second copy sees the first.
cd "$(dirname "$0")"
out=src/bin/Release/net48
dotnet build src -c Release -v q -nologo >/dev/null || exit 1
[ -x $out/Sim ] || cp /usr/bin/mono-sgen $out/Sim
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then exec xvfb-run -a $out/Sim $out/Sim.exe; fi
exec $out/Sim $out/Sim.exe
