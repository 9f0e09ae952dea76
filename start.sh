#!/usr/bin/env bash
# Starts the local OSM/update server from stubs/ and the main program under Mono, pointed at that server.
# Usage: ./start.sh [<offeredVersion> <updateFolder>]   (the two arguments offer an update, see the README)
# Its standard input goes on to the program: one line per message of the map page (see the README).
set -euo pipefail
cd "$(dirname "$0")"
PORT="${ZSP_PORT:-8765}"
dotnet build stubs/OsmServer/OsmServer.vbproj -nologo -v q
dotnet build ZoneScraper/src/ZoneScraperZoneScraper.vbproj -nologo -v q
mono stubs/OsmServer/bin/Debug/net48/OsmServer.exe "$PORT" "$@" &
SERVER=$!
trap 'kill $SERVER 2>/dev/null' EXIT
sleep 1
export MONO_IOMAP=all
export ZSP_OVERPASS_URLS="http://127.0.0.1:$PORT/api/interpreter"
export ZSP_NOMINATIM_URL="http://127.0.0.1:$PORT"
export ZSP_UPDATE_URL="http://127.0.0.1:$PORT/version.json"
APP=ZoneScraper/src/bin/Debug/net48/ZoneScraper.exe
if [ -n "${DISPLAY:-}" ]; then mono "$APP"; else xvfb-run -a -s "-ac -screen 0 1600x1000x24" mono "$APP"; fi
