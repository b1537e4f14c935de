#!/usr/bin/env bash
# Installs what the tests need on a bare machine, builds the library and its tests, and runs them
# under Mono inside Xvfb. Prints "N passed, N failed" last and fails when a test fails.
set -euo pipefail
cd "$(dirname "$0")"
need=""
command -v mono >/dev/null || need="$need mono-devel"
command -v xvfb-run >/dev/null || need="$need xvfb xauth"
[ -e /usr/lib/libgdiplus.so ] || [ -e /usr/lib/x86_64-linux-gnu/libgdiplus.so.0 ] || need="$need libgdiplus"
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
# The update check asks updates.example: point it at this machine.
grep -q "updates.example" /etc/hosts || echo "127.0.0.1 updates.example" >> /etc/hosts
dotnet build -nologo -v q ELROREXDruckerBackend.Tests.vbproj
dotnet build -nologo -v q ../stubs/OmsiPlugin/OmsiPlugin.vbproj
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export MONO_IOMAP=all LANG=de_DE.UTF-8
rm -f /tmp/elrorex-tests.xml
xvfb-run -a mono "$runner" bin/Debug/net48/ELROREXDruckerBackend.Tests.dll -noshadow -noappdomain -xml /tmp/elrorex-tests.xml "$@" || status=$?
python3 -c "import xml.etree.ElementTree as E; a=E.parse('/tmp/elrorex-tests.xml').getroot().find('assembly'); print(a.get('passed')+' passed, '+a.get('failed')+' failed')"
exit ${status:-0}
