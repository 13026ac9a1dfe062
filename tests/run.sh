#!/usr/bin/env bash
# Builds the updater, the stand-ins and the tests, runs the tests under Mono and Xvfb, and ends
# with a line "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
dotnet build tests -c Release -nologo -v q || exit 1
gcc -shared -fPIC -o stubs/libptyioctl.so stubs/ptyioctl.c -ldl || exit 1
results=$(mktemp -d)
MONO_REGISTRY_PATH=$results/registry xvfb-run -a env LD_PRELOAD="$PWD/stubs/libptyioctl.so" \
  mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Release/net48/DWTB01NUpdaterforUser.Tests.dll -xml "$results/results.xml"
python3 - "$results/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    runs = ET.parse(sys.argv[1]).getroot().findall('assembly')
    passed = sum(int(a.get('passed')) for a in runs)
    failed = sum(int(a.get('failed')) + int(a.get('errors')) for a in runs)
except Exception:
    passed, failed = 0, 1
print(f'{passed} passed, {failed} failed')
sys.exit(1 if failed or not passed else 0)
PY
