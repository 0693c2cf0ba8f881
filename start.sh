#!/usr/bin/env bash
# Builds the plug-in, starts Mosquitto on 127.0.0.1:1883 unless a broker runs there, and starts
# the plug-in, which brings up the HomeSeer stand-in (web pages on http://127.0.0.1:8088/).
set -e
cd "$(dirname "$0")"
dotnet build src -v q -nologo
if ! (echo > /dev/tcp/127.0.0.1/1883) 2>/dev/null; then
  printf 'listener 1883 127.0.0.1\nallow_anonymous true\n' > /tmp/zalreVex-mosquitto.conf
  mosquitto -d -c /tmp/zalreVex-mosquitto.conf
fi
cd src/bin/Debug/net48
MONO_IOMAP=all exec mono zalreVex.exe "$@"
