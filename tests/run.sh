#!/bin/bash
# Makes the stand-in certificates, builds both projects, the stand-in service and the tests, starts the stand-in,
# runs the tests under Mono (Xvfb for the windows) and stops the stand-in.
set -eo pipefail
cd "$(dirname "$0")/.."
bash stubs/certs.sh
dotnet build stubs/EetService/EetService.vbproj -nologo -v q
dotnet build tests/Tests.vbproj -nologo -v q
export MONO_IOMAP=all EET_STUB_PROXY=http://127.0.0.1:${EET_STUB_PORT:=18443}
mono stubs/EetService/bin/Debug/net48/EetService.exe $EET_STUB_PORT > tests/bin/stand-in.log 2>&1 &
trap "kill $!" EXIT
for i in $(seq 50); do (echo > /dev/tcp/127.0.0.1/$EET_STUB_PORT) 2>/dev/null && break; sleep 0.2; done
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
log=$(mktemp)
rc=0
xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow 2>&1 | tee "$log" || rc=$?
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/echo "tests: $((\1-\2-\3-\4)) passed, $((\2+\3)) failed, \4 skipped"/p' "$log" | bash
exit $rc
