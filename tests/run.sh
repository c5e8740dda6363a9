#!/usr/bin/env bash
# Builds the solution, then runs every test assembly under Mono (inside one xvfb-run) with xunit's
# console runner and prints the closing line "N passed, N failed, N skipped".
# Extra arguments go to xunit.console (for example: -namespace Zenbetra.Tests.DB).
# Each assembly runs in a mono process of its own without an app domain (-noappdomain): unloading a
# test domain while threads of the code under test or the stand-ins' output readers still run
# crashes Mono (SIGABRT, ThreadAbortException assertion). The run gets a HOME of its own, so Mono's
# per-user registry (~/.mono/registry) and the add-in's folders are not shared with other runs, and a
# TMPDIR of its own for the stand-ins' folders, whose slapd is stopped at the end if a test run that
# crashed left it running.
set -euo pipefail
# One X server for the whole run, on a display number picked at random (an Xvfb that another
# xvfb-run is still stopping takes the socket of a new one on its display number along with it),
# which does not reset when its last client leaves (a client connecting during the reset fails).
[ -n "${TESTS_IN_XVFB:-}" ] || TESTS_IN_XVFB=1 exec xvfb-run -a -n $((100 + RANDOM % 900)) -s "-screen 0 1280x1024x24 -noreset" bash "$0" "$@"
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build ZenmeTro.sln -nologo -clp:ErrorsOnly
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
out=$(mktemp -d)
mkdir "$out/home" "$out/tmp"
trap 'for p in $(find "$out/tmp" -name slapd.pid); do kill "$(cat "$p")" 2>/dev/null; done; rm -rf "$out"' EXIT
# Mono's LDAP client (Novell.Directory.Ldap) races with its own reader thread at every disconnect
# (a NullReferenceException in Connection.shutdown, or a SIGABRT from aborting the exiting reader),
# the more so the busier the process: these namespaces run in a process of their own, unless the
# caller chose tests.
alone=(Zenbetra.Tests.LDAP)
results=()
crashed=0
run() { # run ASSEMBLY NAME [xunit args]
  local t=$1 xml="$out/$2.xml" rc tries=1
  # A namespace run alone for that race gets a second run when Mono crashed on the first.
  [[ " ${alone[*]} " == *" $2 "* ]] && tries=2
  shift 2
  results+=("$xml")
  set +e
  for ((i = 0; i < tries; i++)); do
    HOME="$out/home" TMPDIR="$out/tmp" timeout -k 10 1200 mono "$runner" "$t" -noappdomain -noshadow -nologo -xml "$xml" "$@"
    rc=$?
    [ $rc -gt 1 ] || break
  done
  set -e
  # xunit.console exits 1 when a test failed; anything else but 0 is a crash or the time-out.
  if [ $rc -gt 1 ]; then echo "$t: mono exited with $rc"; crashed=1; fi
}
for t in tests/*/bin/Debug/net48/*.Tests.dll; do
  [ -f "$t" ] || continue
  name=$(basename "$t" .dll)
  if [ $# -gt 0 ]; then run "$t" "$name" "$@"; continue; fi
  own=()
  others=()
  for ns in "${alone[@]}"; do
    if [ -d "tests/$name/${ns#"$name".}" ]; then own+=("$ns"); others+=(-nonamespace "$ns"); fi
  done
  run "$t" "$name" "${others[@]}"
  for ns in "${own[@]}"; do run "$t" "$ns" -namespace "$ns"; done
done
python3 - "$crashed" "${results[@]}" <<'PY'
import sys, xml.etree.ElementTree as ET
n = {"passed": 0, "failed": 0, "skipped": 0, "errors": int(sys.argv[1])}
for path in sys.argv[2:]:
    try:
        root = ET.parse(path).getroot()
    except Exception:
        print(f"no results in {path}")
        n["errors"] += 1
        continue
    for a in root.iter("assembly"):
        for k in n:
            n[k] += int(a.get(k, 0))
        if a.find("errors") is not None:
            n["errors"] += len(a.find("errors"))
print(f"{n['passed']} passed, {n['failed'] + n['errors']} failed, {n['skipped']} skipped")
sys.exit(1 if n["failed"] or n["errors"] or n["passed"] == 0 else 0)
PY
