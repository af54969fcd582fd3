#!/usr/bin/env bash
# ./build.sh        builds every part in the build, the stand-ins and the tests
# ./build.sh test   then runs all tests under Mono, with Windows Forms under Xvfb
#                   (more words go to the xunit runner, e.g. -class Tests.P003.ServerFinderTests)
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
projects=(
  001_OBVOTIX/src/OBVOTIX.vbproj
  002_LanneTo/src/LanneTo.vbproj
  stubs/TaskScheduler/TaskScheduler.vbproj
  stubs/WindowsHost/WindowsHost.vbproj
  005_OBVOTIX/src/OBVOTIX.vbproj
  004_OBVOTIX/src/OBVOTIX.vbproj
  003_OBVOTIXEstablishConnGalPC/src/OBVOTIXEstablishConnGalPC.vbproj
  stubs/PipeClient/PipeClient.vbproj
  stubs/InstallUtil/InstallUtilHost.vbproj
  examples/ManifestCheck/ManifestCheck.vbproj
  stubs/Installer/Installer.vbproj
  tests/Tests.vbproj
)
for p in "${projects[@]}"; do
  dotnet build "$p" -c Release -nologo -v q -clp:ErrorsOnly
done
[ "${1:-}" = test ] || exit 0

out=$root/out/test
rm -rf "$out"; mkdir -p "$out"
export MONO_EVENTLOG_TYPE="local:$out/eventlog"
export MONO_REGISTRY_PATH="$out/registry"
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
status=0
(cd "$out" && xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" "$root/tests/bin/Release/net48/Tests.dll" -noshadow -parallel none -xml "$out/results.xml" "${@:2}") || status=$?
python3 - "$out/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find("assembly")
print(f"{a.get('passed')} passed, {a.get('failed')} failed, {a.get('skipped')} skipped")
PY
exit $status
