#!/usr/bin/env bash
# Builds the game if needed and starts it under mono. It needs a display: without one, run
# it as `xvfb-run -a bash start.sh`.
set -euo pipefail
cd "$(dirname "$0")"

if ! command -v mono >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete
fi

dotnet build 001_Zomband/src
cd 001_Zomband/src/bin/Debug/net48
MONO_IOMAP=all exec mono Zomband.exe
