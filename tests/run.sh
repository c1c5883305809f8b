#!/usr/bin/env bash
# Builds the program and its tests, lays out tests/run as drive C (the runner copied under a
# literal 'C:\Program Files\ObnoRio\' name, the installed-product stand-in beside it), starts
# the update server on 127.0.0.1 and runs the tests under Xvfb.
set -e
cd "$(dirname "$0")"
dotnet build AppTests.vbproj -v q -nologo
dotnet build ../stubs/ObnoRio/ObnoRio.vbproj -v q -nologo
rm -rf run && mkdir run
runner=$(dirname "$(find ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48 -name xunit.console.exe)")
cp "$runner"/*.dll run/
cp bin/Debug/net48/* run/
cp "$runner/xunit.console.exe" 'run/C:\Program Files\ObnoRio\xunit.console.exe'
cp "$runner/xunit.console.exe.config" 'run/C:\Program Files\ObnoRio\xunit.console.exe.config'
cp ../stubs/ObnoRio/bin/Debug/net48/ObnoRio.exe 'run/C:\Program Files\ObnoRio\ObnoRio.exe'
python3 -m http.server 8088 --bind 127.0.0.1 --directory ../stubs/update-server >/dev/null 2>&1 &
server=$!
trap 'kill $server 2>/dev/null || true' EXIT
sleep 1
cd run
status=0
timeout 900 xvfb-run -a mono 'C:\Program Files\ObnoRio\xunit.console.exe' AppTests.dll \
    -noappdomain -parallel none -xml results.xml || status=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse("results.xml").getroot().find("assembly")
print(f"{a.get('passed')} passed, {a.get('failed')} failed, {a.get('skipped')} skipped")
PY
exit $status
