#!/usr/bin/env bash
# Builds every part and runs every test assembly under mono with xunit.console.
# Exit code is non-zero when a build or a test fails.
set -eu
cd "$(dirname "$0")"
dotnet build Fendelor.slnx -nologo -v quiet
# pdklib's Windows tools, laid out as under the update server's Path (stubs/sevenzip).
host=bin/pdk-host
mkdir -p "$host/Services/ContentWizard/bin" "$host/LCW-Work"
cp stubs/sevenzip/7za.exe "$host/Services/ContentWizard/bin/"
cp bin/SfxStub/SfxStub.exe "$host/Services/ContentWizard/bin/7zConModule.sfx"
cp stubs/sevenzip/SIGNCODE.EXE "$host/LCW-Work/"
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# Tests keep their own registry and event log folders.
rm -rf bin/registry bin/eventlog
export MONO_REGISTRY_PATH="$PWD/bin/registry" MONO_EVENTLOG_TYPE="local:$PWD/bin/eventlog"
status=0
mono "$runner" bin/*.Tests/*.Tests.dll -noshadow -parallel none | tee bin/test-output.txt || status=$?
grep -oE 'Total: +[0-9]+, Errors: +[0-9]+, Failed: +[0-9]+' bin/test-output.txt |
  awk -F'[:,] *' '{t+=$2; e+=$4; f+=$6} END {print "tests: " (t-e-f) " passed, " (e+f) " failed"}'
exit $status
