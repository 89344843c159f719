#!/usr/bin/env bash
# Builds the agent, its stand-ins and the tests, then runs every test under Mono, off the user's
# files, and ends with a line "N passed, N failed".
set -uo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$root/tests/TeltaDex.Agent.Tests.vbproj" -nologo -v q || exit 1
bash "$root/stubs/make-certs.sh" || exit 1
export XDG_DATA_HOME=$(mktemp -d) MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=:98
  Xvfb :98 -screen 0 1024x768x24 >/dev/null 2>&1 &
  xvfb=$!
  sleep 1
fi
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
  "$root/tests/bin/Debug/net48/TeltaDex.Agent.Tests.dll" -xml "$XDG_DATA_HOME/results.xml" -noshadow
code=$?
[ -n "${xvfb:-}" ] && kill "$xvfb"
python3 - "$XDG_DATA_HOME/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find("assembly")
print(f"{a.get('passed')} passed, {a.get('failed')} failed")
PY
exit $code
