#!/usr/bin/env bash
# Builds the program, its stand-ins and its tests, and runs the tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth
fi
dotnet build tests/Tests.vbproj
export MONO_IOMAP=all TMPDIR MONO_REGISTRY_PATH
TMPDIR=$(mktemp -d)
MONO_REGISTRY_PATH=$TMPDIR/registry
xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
    tests/bin/Debug/net48/Tests.dll -noshadow
