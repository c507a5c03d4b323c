#!/usr/bin/env bash
# Builds every part, stand-in and the tests, then runs the tests under Mono.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
export MONO_REGISTRY_PATH="$(mktemp -d)/registry"
# The updater's window needs a display: a virtual one when none is set.
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :57 -screen 0 1024x768x24 -nolisten tcp > /dev/null 2>&1 &
  xvfb=$!
  trap 'kill $xvfb' EXIT
  export DISPLAY=:57
fi
dotnet build tests/HexTests.vbproj -nologo -v q -clp:ErrorsOnly
cd tests/bin/Debug/net48
status=0
mono "$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" HexTests.dll -noshadow -xml results.xml "$@" || status=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse("results.xml").getroot().find("assembly")
n = lambda k: int(a.get(k) or 0)
print(f"{n('passed')} passed, {n('failed') + n('errors')} failed, {n('skipped')} skipped")
PY
exit $status
