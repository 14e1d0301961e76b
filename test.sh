#!/usr/bin/env bash
# Builds everything (build.sh), runs every test project, and ends with the totals: "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
bash build.sh || exit 1
source <(sed -n '/^TESTS_NET10=(/,/^)/p;/^TESTS_NET48=(/,/^)/p' build.sh)
results=$(mktemp -d)
rc=0
i=0
for p in "${TESTS_NET10[@]}"; do
  i=$((i+1))
  echo "== test $p"
  dotnet test "$p" -c Release --no-build -nologo --logger "trx;LogFileName=$results/$i.trx" || rc=1
done
XUNIT=$(find ~/.nuget/packages/xunit.runner.console -path '*tools/net48/xunit.console.exe' | sort | tail -1)
for p in "${TESTS_NET48[@]}"; do
  i=$((i+1))
  dll=$(find "$(dirname "$p")/bin/Release" -name "$(basename "${p%.*}").dll" | head -1)
  echo "== test $dll"
  # Mono 6.8 now and then aborts while unloading the tests' AppDomain, after the last test, with no
  # results written and at times exit code 0: such a run (no results file) is run again, up to five runs in all; failed tests are never run again.
  for try in 1 2 3 4 5; do
    (cd "$(dirname "$dll")" && mono "$XUNIT" "$(basename "$dll")" -nologo -noshadow -xml "$results/$i.xml"); r=$?
    [ -f "$results/$i.xml" ] && { [ $r = 0 ] || rc=1; break; }
    [ $try = 5 ] && rc=1 || echo "== no results (the runtime aborted): again"
  done
done
python3 - "$results" <<'PY'
import glob, sys, xml.etree.ElementTree as ET
p = f = 0
for t in glob.glob(sys.argv[1] + '/*.trx'):
    c = ET.parse(t).getroot().find('.//{*}Counters')
    p += int(c.get('passed', 0)); f += int(c.get('failed', 0)) + int(c.get('error', 0))
for x in glob.glob(sys.argv[1] + '/*.xml'):
    for a in ET.parse(x).getroot().iter('assembly'):
        p += int(a.get('passed', 0)); f += int(a.get('failed', 0)) + int(a.get('errors', 0))
print(f'{p} passed, {f} failed')
PY
exit $rc
