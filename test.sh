#!/bin/bash
# Builds everything, starts the stand-ins the tests share, runs every test assembly under Mono
# (inside Xvfb for the windows) and ends with the line "N passed, N failed".
cd "$(dirname "$0")"
export MONO_IOMAP=all
./build.sh || { echo "0 passed, 1 failed"; exit 1; }
work=$(mktemp -d)
pids=()
# SQL Server stand-in for the tests, on the port that config/AccessControl.ini names.
if [ -f stubs/sqlserver/bin/sqlserver.dll ]; then
  dotnet stubs/sqlserver/bin/sqlserver.dll --port 11433 --db "$work/AccessControl.db" --schema db/schema.sql \
    --user sa --password 'AccessControl1!' > "$work/sqlserver.log" 2>&1 &
  pids+=($!)
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/11433) 2>/dev/null && break; sleep 0.2; done
fi
runner=$(ls ~/.nuget/packages/nunit.consolerunner/*/tools/nunit3-console.exe | tail -1)
mkdir -p "$work/results"
for dll in tests/*/bin/*.Tests.dll; do
  name=$(basename "$dll" .dll)
  xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" "$dll" --noheader --workers=1 \
    --result="$work/results/$name.xml" || true
done
for p in "${pids[@]}"; do kill "$p" 2>/dev/null; done
python3 - "$work/results" <<'PY'
import glob, sys, xml.etree.ElementTree as ET
passed = failed = 0
for f in glob.glob(sys.argv[1] + "/*.xml"):
    r = ET.parse(f).getroot()
    passed += int(r.get("passed", 0)); failed += int(r.get("failed", 0))
if not glob.glob(sys.argv[1] + "/*.xml"): failed += 1
print(f"{passed} passed, {failed} failed")
sys.exit(1 if failed else 0)
PY
