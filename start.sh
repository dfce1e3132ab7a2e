#!/usr/bin/env bash
# Builds the Logo Changer and its stand-ins and starts it under Mono (under Xvfb where there is no
# display). The WMI stand-in lies beside the program and answers from SCCM_SITE_FILE, by default
# the sample stubs/site.xml; SCCM_SITE_FILE= (empty) starts it with no site to ask. The report-server
# stand-in serves the catalog folder SSRS_CATALOG on port 8531, the sample's report server, until
# the program exits.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb xauth
fi
dotnet build src/LogoChanger.vbproj
dotnet build stubs/Stubs.vbproj
cp stubs/bin/Debug/net48/Stubs.exe src/bin/Debug/net48/
catalog=${SSRS_CATALOG:-/tmp/logo-changer-catalog}
mkdir -p "$catalog/ConfigMgr_PS1/Report Resources"
mono stubs/bin/Debug/net48/Stubs.exe 8531 "$catalog" &
server=$!
trap 'kill $server' EXIT
export MONO_IOMAP=all SCCM_SITE_FILE=${SCCM_SITE_FILE-$PWD/stubs/site.xml}
if [ -n "${DISPLAY:-}" ]; then
    mono src/bin/Debug/net48/LogoChanger.exe
else
    xvfb-run -a mono src/bin/Debug/net48/LogoChanger.exe
fi
