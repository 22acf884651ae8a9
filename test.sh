#!/usr/bin/env bash
# Builds the whole suite (Albezo.sln) and runs every test assembly under Mono with xunit.runner.console.
# Prints one closing line "N passed, N failed" over all test assemblies; exits non-zero when a test fails.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
results=$(mktemp -d)

# Tests of the cache part talk to a real redis-server on 127.0.0.1.
if command -v redis-server >/dev/null && ! redis-cli -h 127.0.0.1 ping >/dev/null 2>&1; then
  redis-server --bind 127.0.0.1 --port 6379 --save "" --dir /tmp --daemonize yes >/dev/null
fi

if ! dotnet build Albezo.sln -c Release -nologo -v q; then
  echo "0 passed, 1 failed"
  exit 1
fi

packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
display=()
if [ -z "${DISPLAY:-}" ] && command -v xvfb-run >/dev/null; then display=(xvfb-run -a); fi

status=0
for dll in $(find tests -path '*/bin/Release/net48/*.Tests.dll' | sort); do
  name=$(basename "$dll" .dll)
  echo "== $name"
  "${display[@]}" mono "$runner" "$dll" -nologo -noshadow -xml "$results/$name.xml" || status=1
  [ -f "$results/$name.xml" ] || echo "<assemblies><assembly total=\"1\" passed=\"0\" failed=\"1\" errors=\"0\"/></assemblies>" > "$results/$name.xml"
done

python3 - "$results" <<'PY'
import glob, sys, xml.etree.ElementTree as ET
passed = failed = 0
for f in glob.glob(sys.argv[1] + '/*.xml'):
    for a in ET.parse(f).getroot().iter('assembly'):
        passed += int(a.get('passed', 0))
        failed += int(a.get('failed', 0)) + int(a.get('errors', 0))
print(f'{passed} passed, {failed} failed')
sys.exit(1 if failed else 0)
PY
[ $? -eq 0 ] || status=1
rm -rf "$results"
exit $status
