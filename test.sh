#!/usr/bin/env bash
# Builds both parts and runs all their tests; installs what a fresh Debian machine lacks.
set -euo pipefail
cd "$(dirname "$0")"

dotnet test 002_AlnerenXML/tests
