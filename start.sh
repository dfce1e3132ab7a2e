#!/usr/bin/env bash
# Builds the Logo Changer and starts it under Mono (under Xvfb where there is no display).
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth
fi
dotnet build src/LogoChanger.vbproj
export MONO_IOMAP=all
if [ -n "${DISPLAY:-}" ]; then
    mono src/bin/Debug/net48/LogoChanger.exe
else
    xvfb-run -a mono src/bin/Debug/net48/LogoChanger.exe
fi
