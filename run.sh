#!/usr/bin/env bash
# Starts the stand-in for the web services on a loopback port, runs the example host against it
# on the current display, and stops the stand-in afterwards.
# Usage: bash run.sh census|noaa browse|read ID|attrs ID|search EXPRESSION
# PORT sets the port (8765); KEY sets the key sent (the stand-in's own; an empty Census key makes
# the back end ask for one).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build BackEnd.slnx -nologo -v quiet >/dev/null
port=${PORT:-8765}
mono stubs/bin/Debug/net48/StandIn.exe "$port" >/dev/null &
standin=$!
trap 'kill $standin' EXIT
until (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do sleep 0.2; done
if [ "$1" = census ]; then
  mono example/bin/Debug/net48/Example.exe "$@" "http://127.0.0.1:$port/census" "${KEY-census-stand-in-key}"
else
  mono example/bin/Debug/net48/Example.exe "$@" "http://127.0.0.1:$port/noaa" "${KEY-noaa-stand-in-token}"
fi
