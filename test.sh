#!/usr/bin/env bash
# Builds every part (Backend.sln) and runs all test assemblies under Mono with xunit's console
# runner; ends with one line "N passed, N failed" over all of them.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Backend.sln -nologo -v q -clp:ErrorsOnly || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
results=$(mktemp -d)
# Mono keeps LocalMachine's registry in files; the tests get a store of their own.
export MONO_REGISTRY_PATH="$results/registry"
status=0
for dll in tests/*/bin/Debug/*.Tests.dll; do
  mono "$runner" "$dll" -noshadow -xml "$results/$(basename "$dll").xml" || status=1
done
python3 - "$results" <<'PY'
import glob, sys, xml.etree.ElementTree as ET
passed = failed = skipped = 0
for f in glob.glob(sys.argv[1] + '/*.xml'):
    for a in ET.parse(f).getroot().iter('assembly'):
        passed += int(a.get('passed', 0)); failed += int(a.get('failed', 0)) + int(a.get('errors', 0))
        skipped += int(a.get('skipped', 0))
print(f'{passed} passed, {failed} failed' + (f', {skipped} skipped' if skipped else ''))
PY
rm -rf "$results"
exit $status
