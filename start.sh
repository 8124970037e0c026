#!/usr/bin/env bash
# Builds if needed, seeds the regional settings, starts the eBay stand-in server on
# 127.0.0.1:8080 in the background and runs the program (under xvfb-run when there is no DISPLAY).
set -u
cd "$(dirname "$0")"
dotnet build JustDeals.slnx -nologo -v q -clp:ErrorsOnly || exit 1
mono stubs/RegionalSettings/bin/Debug/net48/RegionalSettings.exe || exit 1
mono stubs/EbayStandIn/bin/Debug/net48/EbayStandIn.exe 8080 &
server=$!
trap 'kill $server' EXIT
export PATH="$PWD/stubs/bin:$PATH" MONO_IOMAP=all
if [ -n "${DISPLAY:-}" ]; then
  mono src/bin/Debug/net48/JustDeals.exe
else
  xvfb-run -a mono src/bin/Debug/net48/JustDeals.exe
fi
