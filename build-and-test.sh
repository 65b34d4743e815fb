#!/usr/bin/env bash
# Builds everything (both programs, the libraries, the stand-ins, the tests) and runs the tests
# under Mono, with the stand-in server and an X display (xvfb-run when none is set).
# Ends with the line "N passed, N failed".
set -e
here=$(cd "$(dirname "$0")" && pwd)
cd "$here"
dotnet build Product.slnx -nologo -v q
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
port=${STANDIN_PORT:-18081}
mono out/StandInServer.exe "$port" > /tmp/standin-tests.log 2>&1 &
server=$!
trap 'kill $server 2>/dev/null' EXIT
mkdir -p tests/results
run=(mono "$runner" tests/bin/Debug/Tests.dll -parallel none -noshadow -xml tests/results/results.xml)
set +e
if [ -n "$DISPLAY" ]; then
  http_proxy="http://127.0.0.1:$port" MONO_IOMAP=all "${run[@]}"
else
  http_proxy="http://127.0.0.1:$port" MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24" "${run[@]}"
fi
status=$?
set -e
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse("tests/results/results.xml").getroot().find("assembly")
print(f"{a.get('passed')} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed")
PY
exit $status
