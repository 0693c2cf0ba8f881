#!/usr/bin/env bash
# Builds everything (the tests reference the plug-in and the stubs) and runs the tests under Mono.
# Needs a broker on 127.0.0.1:1883 (start.sh and .ci/run start one).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -v q -nologo
runner=$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48" -name xunit.console.exe)
status=0
MONO_IOMAP=all timeout 3600 mono "$runner" bin/Debug/net48/GALRIRIA.Tests.dll -noshadow -noappdomain -xml /tmp/zalreVex-tests.xml || status=$?
python3 - <<'PY'
import xml.etree.ElementTree as E
a = E.parse("/tmp/zalreVex-tests.xml").getroot().find("assembly")
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed, {a.get('skipped')} skipped")
PY
exit $status
