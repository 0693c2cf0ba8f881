#!/usr/bin/env bash
# Builds the plug-in, starts Mosquitto on 127.0.0.1:1883 unless a broker runs there, starts the
# vendor look-up stand-in on 127.0.0.1:8089 unless something answers there (and
# sets BeaconVendorURL to it when the INI has none), and starts the plug-in, which brings up the
# HomeSeer stand-in (web pages on http://127.0.0.1:8088/).
set -e
cd "$(dirname "$0")"
dotnet build src -v q -nologo
dotnet build stubs/MacVendors -v q -nologo
if ! (echo > /dev/tcp/127.0.0.1/1883) 2>/dev/null; then
  printf 'listener 1883 127.0.0.1\nallow_anonymous true\n' > /tmp/zalreVex-mosquitto.conf
  mosquitto -d -c /tmp/zalreVex-mosquitto.conf
fi
if ! (echo > /dev/tcp/127.0.0.1/8089) 2>/dev/null; then
  mono stubs/MacVendors/bin/Debug/net48/MacVendors.exe 8089 &
fi
cd src/bin/Debug/net48
mkdir -p Config
grep -qs '^\[General\]' Config/zalreVex.ini || echo '[General]' >> Config/zalreVex.ini
grep -qi '^BeaconVendorURL=' Config/zalreVex.ini || sed -i "/^\[General\]/a BeaconVendorURL=http://127.0.0.1:8089/" Config/zalreVex.ini
MONO_IOMAP=all exec mono zalreVex.exe "$@"
