#!/usr/bin/env bash
# Builds the solution, then runs every test assembly under Mono (inside xvfb-run) with xunit's
# console runner and prints the closing line "N passed, N failed, N skipped".
# Extra arguments go to xunit.console (for example: -namespace Zenbetra.Tests.DB).
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build ZenmeTro.sln -nologo -clp:ErrorsOnly
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
assemblies=()
for t in tests/*/bin/Debug/net48/*.Tests.dll; do
  [ -f "$t" ] && assemblies+=("$t")
done
out=$(mktemp -d)
set +e
xvfb-run -a mono "$runner" "${assemblies[@]}" -noshadow -nologo -xml "$out/results.xml" "$@"
set -e
python3 - "$out/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    root = ET.parse(sys.argv[1]).getroot()
except Exception:
    print("0 passed, 0 failed, 0 skipped"); sys.exit(1)
n = {"passed": 0, "failed": 0, "skipped": 0, "errors": 0}
for a in root.iter("assembly"):
    for k in n:
        n[k] += int(a.get(k, 0))
    if a.find("errors") is not None:
        n["errors"] += len(a.find("errors"))
print(f"{n['passed']} passed, {n['failed'] + n['errors']} failed, {n['skipped']} skipped")
sys.exit(1 if n["failed"] or n["errors"] or n["passed"] == 0 else 0)
PY
