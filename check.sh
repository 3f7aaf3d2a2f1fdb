#!/usr/bin/env bash
# Builds every part and runs all the tests on this machine. On a clean Debian machine it first
# installs what it needs (Mono, Xvfb; PostgreSQL and CUPS through the stand-ins' own scripts).
set -euo pipefail
cd "$(dirname "$0")"
need=""
command -v mono >/dev/null || need="$need mono-complete"
command -v xvfb-run >/dev/null || need="$need xvfb"
command -v python3 >/dev/null || need="$need python3"
if [ -n "$need" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
dotnet build PuntoVenta.slnx -nologo -v q -clp:ErrorsOnly
bash stubs/SqlServer/start.sh fresh
bash stubs/printer/setup.sh >/dev/null
export LANG=es_PY.UTF-8 MONO_IOMAP=all
for run in 1 2; do xvfb-run -a mono examples/DiaDeCaja/bin/Debug/DiaDeCaja.exe >/dev/null; done
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
status=0
xvfb-run -a mono "$runner" tests/PuntoVenta.Tests/bin/Debug/PuntoVenta.Tests.dll \
    tests/Funcion.Tests/bin/Debug/Funcion.Tests.dll -noshadow -parallel none -xml /tmp/puntoventa-tests.xml || status=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
r = ET.parse("/tmp/puntoventa-tests.xml").getroot().findall("assembly")
n = lambda k: sum(int(a.get(k, 0)) for a in r)
print(f"{n('passed')} passed, {n('failed') + n('errors')} failed, {n('skipped')} skipped")
PY
exit $status
