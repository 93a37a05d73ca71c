#!/usr/bin/env bash
# Builds the whole solution, then runs every test assembly (tests/*/bin/.../*.Tests.dll)
# with the xunit console runner under Mono, inside Xvfb for the tests that open windows.
# Optional arguments: test assembly names to run (e.g. 013_VisualMicroSettingsAbstractions.Tests).
set -uo pipefail
shopt -s nullglob
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build EmbeddedBoards.sln -nologo -v q -clp:ErrorsOnly || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
results=$(mktemp -d)
status=0
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
  name=$(basename "$dll" .dll)
  if [ $# -gt 0 ] && [[ " $* " != *" $name "* ]]; then continue; fi
  xvfb-run -a mono "$runner" "$dll" -noshadow -parallel none -xml "$results/$name.xml" || status=1
done
python3 - "$results" <<'PY'
import glob, sys, xml.etree.ElementTree as ET
p = f = s = 0
for x in glob.glob(sys.argv[1] + "/*.xml"):
    for a in ET.parse(x).getroot().iter("assembly"):
        p += int(a.get("passed", 0)); f += int(a.get("failed", 0)); s += int(a.get("skipped", 0))
print(f"{p} passed, {f} failed, {s} skipped")
PY
exit $status
