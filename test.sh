#!/usr/bin/env bash
# Builds the whole solution, then runs the test assembly of every tests/*.Tests project in it
# with the xunit console runner under Mono, inside one Xvfb for the tests that open windows.
# Optional arguments: test assembly names to run (e.g. 013_VisualMicroSettingsAbstractions.Tests).
set -uo pipefail
shopt -s nullglob
cd "$(dirname "$0")"
# One X server for the whole run, which never resets: by default Xvfb resets when its last client
# disconnects, and a test process that connects during that reset finds no display.
[ -n "${TEST_SH_XVFB:-}" ] || TEST_SH_XVFB=1 exec xvfb-run -a -s -noreset "$PWD/test.sh" "$@"
export MONO_IOMAP=all
dotnet build EmbeddedBoards.sln -nologo -v q -clp:ErrorsOnly || exit 1
# The modem-line stand-in, preloaded into the tests so that Mono's SerialPort opens a pty.
mkdir -p stubs/ModemLines/bin && gcc -shared -fPIC -o stubs/ModemLines/bin/modem-lines.so stubs/ModemLines/modem-lines.c -ldl || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
results=$(mktemp -d)
status=0
for proj in $(dotnet sln EmbeddedBoards.sln list | grep -E '^tests/.*\.Tests\.(cs|vb)proj$'); do
  name=$(basename "${proj%.*}")
  dll="$(dirname "$proj")/bin/Debug/net48/$name.dll"
  if [ $# -gt 0 ] && [[ " $* " != *" $name "* ]]; then continue; fi
  # Each assembly gets an empty HOME of its own, so Mono's registry starts empty. Runs of one
  # assembly from two test.sh at once on a machine take turns (011's debug server, simavr, listens
  # on its fixed port 1234).
  # Mono can crash or hang while unloading the test domain after the tests have finished (no
  # results are written then): a run still going two minutes after the runner printed
  # "Finished:" is stopped, and such a run is made once more.
  run() {
    rm -f "$results/$name.log"
    ( HOME=$(mktemp -d) LD_PRELOAD="$PWD/stubs/ModemLines/bin/modem-lines.so" timeout -k 10 900 flock -o "/tmp/test.sh-$name.lock" mono "$runner" "$dll" -noshadow -parallel none -xml "$results/$name.xml" 2>&1 &
      pid=$!
      ( until grep -q "^  Finished: " "$results/$name.log"; do sleep 1; done; sleep 120; kill $pid ) >/dev/null 2>&1 &
      wait $pid; rc=$?; kill $! 2>/dev/null; exit $rc ) | tee "$results/$name.log"
  }
  run || { grep -q "^  Finished: " "$results/$name.log" && [ ! -e "$results/$name.xml" ] &&
    echo "test.sh: $name ended without results after its tests had finished; run once more" && run; } || status=1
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
