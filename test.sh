#!/usr/bin/env bash
# Builds both parts and runs all their tests; installs what a fresh Debian machine lacks.
set -euo pipefail
cd "$(dirname "$0")"

# The game runs under mono, and its tests need a display.
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth
fi

dotnet test 002_AlnerenXML/tests

dotnet build 001_Zomband/tests
out=001_Zomband/tests/bin/Debug/net48
cp ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/* "$out"
cd "$out"
MONO_IOMAP=all xvfb-run -a mono xunit.console.exe Zomband.Tests.dll -appdomains denied
